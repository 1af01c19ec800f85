/*
 * A form whose methods run one request round-trip on a separate STA thread. Stored encoded strings
 * are decoded, two address fields are spliced into the request XML, and the re-encoded XML is
 * passed to clstestform.showtestform. The result is then handed to BrowserForm.myfrm. Because both
 * launchers Join the worker thread, the caller blocks until the round-trip ends.
 */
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
         
         
          /// <summary>
          /// The message box is modal, so linkclient starts only after it is closed, and it uses
          /// whatever linpa, surl and uspa the last showLinClient call stored.
          /// </summary>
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
                // Only uspa is page-encoded when stored; linpa and surl are kept as given and
                // decoded later in linkclient.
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
                  
                  string xml=Converter.to_str_decode_lin(linpa);
                  string addrs=Converter.to_str_decode_lin(surl);//xml参数
                  // The decoded address string is split on '●': field 0 goes into remoteaddr2 and
                  // field 1 into adr2, and with fewer than two fields the indexing throws, which
                  // the catch below only logs.
                  string[] fields=addrs.Split(new char[]{'●'});
                  xml=xml.Replace("<adr2></adr2>","<adr2>"+string.Format("<![CDATA[{0}]]>",fields[1])+"</adr2>");
                  xml=xml.Replace("<remoteaddr2></remoteaddr2>","<remoteaddr2>"+string.Format("<![CDATA[{0}]]>",fields[0])+"</remoteaddr2>");         
                  string encoded=Converter.to_str_encode_lin(xml);
                
                  clstestform test=new clstestform();
                 BrowserForm.myfrm.SetFromState(0);
                  
                  Program.WriteLog("----tmclassxml.WebClient-----"+encoded);
                 
                  string result=test.showtestform(encoded ,"getobjectxmlForm");
                  // Every '^' in the result is turned back into '&' before it is passed on
                  // together with uspa.
                  BrowserForm.myfrm.ShowResult(result.Replace("^","&"),uspa);
                  Program.WriteLog("----tmclassxml.__linkclient-----"+result);
              }catch(Exception e)
              {
                  Program.WriteLog("----tmclassxml.__linkclient-----"+e.Message);
              }finally{
                 
                   // Runs on success and on failure, even when decoding throws before
                   // SetFromState(0), so state 1 is always set again at the end.
                   BrowserForm.myfrm.SetFromState(1);
              }
               
          }
      }
      
       
}
