/*
 * Makes a JPEG thumbnail. It loads the source image, works out the output size and the source
 * rectangle from the mode, draws that rectangle scaled onto a white bitmap with high-quality
 * interpolation, and saves the result. The mode is matched case-insensitively, and an unknown mode
 * stretches the whole image to width by height. The finally block disposes the source, bitmap and
 * graphics whether or not saving succeeds.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;

namespace BrabeRix.Common
{
    public class ImageSave
    {
        //生成的缩略图文件名图片宽度与高度，截图的方式
        public static void MakeThumbnail(string originalImagePath, string thumbnailPath, int width, int height, string mode)
        {
            // Loaded outside the try, so a failed load leaves nothing to dispose.
            Image originalImage = Image.FromFile(originalImagePath);
            Image bitmap = null;
            Graphics g = null;
            try
            {
                int towidth = width;
                int toheight = height;
                int x = 0;
                int y = 0;
                int ow = originalImage.Width;
                int oh = originalImage.Height;

                switch (mode.ToUpper())
                {
                    case "W"://指定宽，高按比例
                        // Integer arithmetic truncates, so an 800x600 source with width 200 gives
                        // a height of 600*200/800 = 150.
                        toheight = originalImage.Height * width / originalImage.Width;
                        break;
                    case "H"://指定高，宽按比例
                        towidth = originalImage.Width * height / originalImage.Height;
                        break;
                    case "CUT"://指定高宽裁减
                        // Crops the centre to the target ratio. An 800x600 source into 200x200 is
                        // wider (1.33 > 1), so oh=600, ow=600, x=100 and y=0.
                        if ((double)originalImage.Width / (double)originalImage.Height > (double)towidth / (double)toheight)
                        {
                            oh = originalImage.Height;
                            ow = originalImage.Height * towidth / toheight;
                            y = 0;
                            x = (originalImage.Width - ow) / 2;
                        }
                        else
                        {
                            ow = originalImage.Width;
                            // Here height equals toheight, as CUT leaves the target size
                            // unchanged.
                            oh = originalImage.Width * height / towidth;
                            x = 0;
                            y = (originalImage.Height - oh) / 2;
                        }
                        break;
                    default:
                        break;
                }
                //新建一个bmp图片
                bitmap = new System.Drawing.Bitmap(towidth, toheight);
                //新建一个画板
                g = System.Drawing.Graphics.FromImage(bitmap);
                //设置高质量插值法
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.High;
                //设置高质量，低速度呈现平滑程度
                g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
                //清空画布并以白色背景色填充
                g.Clear(Color.White);
                //在指定位置并且按指定大小绘制原图片的指定部分
                g.DrawImage(originalImage, new Rectangle(0, 0, towidth, toheight), new Rectangle(x, y, ow, oh), GraphicsUnit.Pixel);
                //以jpg格式保存缩略图
                bitmap.Save(thumbnailPath, ImageFormat.Jpeg);

            }
            catch (System.Exception e)
            {
                // Rethrowing with throw e resets the stack trace to this line; finally still frees
                // the objects made so far.
                throw e;
            }
            finally
            {
                // Runs after both success and a rethrown failure, so the file handle held by
                // FromFile is released either way.
                originalImage.Dispose();
                if (bitmap != null) bitmap.Dispose();
                if (g != null) g.Dispose();
            }
        }

    }
}
