using System;

using System.Windows.Forms;
using BrabeRix.Common;
using testxml;
using System.Threading;

namespace CefSharp.WinForms.Example.Gdoa
{
    
     public class TCenter : Form
     {
 
         public string msg { get; set; }
         public string linpa { get; set; }//xml请求
         public string surl { get; set; }//返回的地址加密串
         public string uspa { get; set; }//检验登录加密串
         public void showMsg(){
 
              MessageBox.Show(msg);
          } 
         
         
          public void showMsg1(string txt){
                msg=txt;
                showMsg();            
                showclient();
              }            
              
          public void showLinClient(string linpa,string surl,string uspa)
              {
                msg=linpa;
                this.linpa=linpa;
                this.surl=surl;
                this.uspa=BrabeRix.Common.Converter.to_str_url_pageencode(uspa);;
             
                Thread th= new Thread(new ThreadStart(linkclient));
                th.SetApartmentState(ApartmentState.STA);
                th.IsBackground = true;
                th.Start();
                th.Join();
            }
    
      		public void showclient(){
		  
				Thread th= new Thread(new ThreadStart(linkclient));
				th.SetApartmentState(ApartmentState.STA);
				th.IsBackground = true;
				th.Start();
				th.Join();
		  }
            public void linkclient(){
              try{
                  
                  string s2=Converter.to_str_decode_lin(linpa);
                  string s6=Converter.to_str_decode_lin(surl);//xml参数
                  string[] fields=s6.Split(new char[]{'●'});
                  s2=s2.Replace("<adr2></adr2>","<adr2>"+string.Format("<![CDATA[{0}]]>",fields[1])+"</adr2>");
                  s2=s2.Replace("<remoteaddr2></remoteaddr2>","<remoteaddr2>"+string.Format("<![CDATA[{0}]]>",fields[0])+"</remoteaddr2>");         
                  string s3=Converter.to_str_encode_lin(s2);
                
                  clstestform test=new clstestform();
                 BrowserForm.myfrm.SetFromState(0);
                  
                  Program.WriteLog("----tmclassxml.WebClient-----"+s3);
                 
                  string s4=test.showtestform(s3 ,"getobjectxmlForm");
                  BrowserForm.myfrm.ShowResult(s4.Replace("^","&"),uspa);
                  Program.WriteLog("----tmclassxml.__linkclient-----"+s4);
              }catch(Exception e)
              {
                  Program.WriteLog("----tmclassxml.__linkclient-----"+e.Message);
              }finally{
                 
                   BrowserForm.myfrm.SetFromState(1);
              }
               
          }
      }
      
       
}
