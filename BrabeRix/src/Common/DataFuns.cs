/*
 * Copies a DataTable into a twin whose Int64, DateTime and float columns are typed as string, so
 * those values go to JSON as text. The copy keeps column names and order, and any exception yields
 * null.
 */
using System;
using System.Data;

namespace BrabeRix.Common
{
    public class DataFuns
    {
        //将数据集转成可以Json序列化的数据集
        public static DataTable Datatable2JsonDt(DataTable dt)
        {
            try
            {
                    if (dt == null) return null;
                    // Clone copies the schema only, so the new table starts with no rows.
                    DataTable dt2 = dt.Clone();

                    for (int j = 0; j < dt.Columns.Count; j++)
                    {//这里主要针对类型进行改变，也可以根据自己的需要进行改变。
                        if (dt.Columns[j].DataType == typeof(Int64) || dt.Columns[j].DataType == typeof(DateTime) || dt.Columns[j].DataType == typeof(float))
                        {
                            // Retyping a column is allowed here only because dt2 holds no rows
                            // yet.
                            dt2.Columns[j].DataType = typeof(string);
                        }
                    }
                    for (int i = 0; i < dt.Rows.Count; i++)
                    {
                        DataRow row = dt2.NewRow();
                        for (int j = 0; j < dt.Columns.Count; j++)
                        {
                            row[dt.Columns[j].ColumnName] = dt.Rows[i][dt.Columns[j].ColumnName];
                        }
                        dt2.Rows.Add(row);
                    }

                    return dt2;
            }
            catch
            {
                return null;
            }
        }
    }
}
