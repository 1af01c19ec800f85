/*
 * Holds the program's site settings and converts them to and from text with ClassSerializers,
 * stored in a UTF-8 file. A GdoaSetting keeps a list of SiteMsg entries told apart by sitetype:
 * lookups take the first entry of a given type, and saveSiteMsg either updates that entry or
 * appends a copy. Loading runs initGdoaSettingFile, then initGdoaSettingTxt, which falls back to a
 * default object on any parse failure. It then fills in placeholder URLs for the type 1 and type 2
 * entries when they are blank. The static helpers map the home placeholder URL to a local HTML
 * file and map favicon requests back to that placeholder.
 */
using System;

using BrabeRix;
using BrabeRix.Common;
using System.IO;
using System.Collections.Generic;

namespace CefSharp.WinForms.Example.Gdoa
{
     public class GdoaSetting
    {
         public int checkflashskip;
         public int checkflash;
         public int hasflash;
         public string unitname;
        
         /// <summary>
         /// Type 1 is read by getSiteHome and type 2 by getSiteZsrz, while any number of type 3
         /// entries come back from getSiteOther; for types 1 and 2 only the first match in list
         /// order is ever used.
         /// </summary>
         public List<SiteMsg> sitelst ;
         public GdoaSetting()
         {
             checkflashskip=0;
             checkflash=1;
             hasflash=0;
             unitname="";
             sitelst=new List<SiteMsg>(); 
         }
        /// <summary>
        /// Returns a copy of the first type 1 entry, or a blank SiteMsg with an empty siteurl when
        /// there is none; editing the result changes nothing stored until it is passed to
        /// saveSiteMsg.
        /// </summary>
        public SiteMsg getSiteHome()
          {
              foreach (SiteMsg m in sitelst)
              {
                  if(m.sitetype==1)return m.Clone();
              }
              return new SiteMsg();
          }
        public SiteMsg getSiteZsrz()
            {
                foreach (SiteMsg m in sitelst)
                {
                    if(m.sitetype==2)return m.Clone();
                }
                return new SiteMsg();
            }
            
        /// <summary>
        /// Unlike the two getters above, this returns the stored objects themselves, so changing
        /// them changes sitelst directly.
        /// </summary>
        public List<SiteMsg> getSiteOther()
              {
                  List<SiteMsg> ret=new List<SiteMsg>();
                  foreach (SiteMsg m in sitelst)
                  {
                      if(m.sitetype==3)ret.Add(m);
                  }
                  return ret;
              }
              
              //查找
              //-1表示没有
              public int findSiteMsg(int sitetype)
              {
                  int ret=-1;
                  for(int i=0;i<sitelst.Count;i++)
                  {
                      SiteMsg m=sitelst[i];
                      if(m.sitetype==sitetype){
                          ret=i;break;
                      }
                  }
                  return ret;
              }
              
              /// <summary>
              /// Upsert keyed on sitetype: an existing entry of that type has its name, url and
              /// content overwritten in place (its type is kept), otherwise a copy is appended so
              /// the caller's object never becomes part of the list.
              /// </summary>
              public void saveSiteMsg(SiteMsg site)
              {
                  int cur=findSiteMsg(site.sitetype);
                  if(cur>=0)
                  {
                      sitelst[cur].sitename=site.sitename;
                      sitelst[cur].siteurl=site.siteurl;
                       sitelst[cur].sitecontent=site.sitecontent;
                  }
                  else
                  {
                      sitelst.Add(site.Clone());
                  }
              }
              
              
              /// <summary>
              /// Null or empty text, a serializer exception or a null result all land in the catch
              /// and yield a fresh default object with an empty list; in every case this instance's
              /// sitelst ends up as the very same list object as the returned one's, so edits
              /// through either are seen by both.
              /// </summary>
              public GdoaSetting initGdoaSettingTxt(string txt)
              {
                  try
                  {
                      if(txt==null||txt.Length<1)throw new Exception("缺省配置");
                      GdoaSetting ret = ClassSerializers.String2Objcec<GdoaSetting>(txt,false);
                      if (ret == null)
                      {
                          throw new Exception("缺省配置");
                      }
                      sitelst=new List<SiteMsg>();
                      sitelst=ret.sitelst;
                      return ret;
                  }catch{
                     GdoaSetting ret=new GdoaSetting();
                     sitelst=ret.sitelst;
                     return ret;
                  }
              }
         
          public GdoaSetting initGdoaSettingFile(string apppath,string filename)
          {
              // A missing file gives plain defaults without the placeholder entries that are added
              // below for an existing file.
              if(!File.Exists(filename)){
                  return new GdoaSetting();
              }
              else{
                  string txt=IO.read_file_utf8(filename);
                   GdoaSetting m=initGdoaSettingTxt(txt);
                  
                   SiteMsg zsrz=m.getSiteZsrz();
                   // getSiteZsrz returns a blank SiteMsg when no type 2 entry exists, so setting
                   // its type and url here and saving it appends a new entry; an existing entry
                   // with an empty url is updated instead.
                   if(zsrz.siteurl.Length<1)
                      {
                          zsrz.sitetype=2;
                          zsrz.siteurl="http://5Y.Study";
                          m.saveSiteMsg(zsrz);
                      }
                      
                      
                       SiteMsg home=m.getSiteHome();
                   if(home.siteurl.Length<1)
                      {
                          home.sitetype=1;
                          home.siteurl="http://5Y.Study.home";
                          m.saveSiteMsg(home);
                      }
                      
                   return m;
              }
          }
          
          public static string getSiteSetUrl(string apppath,string url)
          {
	      // Example: with apppath "C:\app" and the home placeholder URL, Path.Combine gives
	      // "C:\app\lanleRia/file/home/index.html", which becomes
	      // "C:/app/lanleRia/file_home/index.html" after the two replacements; if the file is
	      // absent the result is "". Any other url is returned unchanged.
	      if(url.ToLower()=="http://5y.study.home"){
	          string filehome=System.IO.Path.Combine(apppath,"lanleRia/file/home/index.html");
                  if(File.Exists(filehome))
                  {
	                  return filehome.Replace("\\","/").Replace("/file/","/file_");
	              }
                  else
                  {
                      return "";
                  }
              }else return url;
          }
         
          public static string getSiteSetName(string url)
          {
              if(url.ToLower().EndsWith("/favicon.ico"))
              {
                  return "http://5Y.Study.home";
              }else
              return url;
          }
          
         
          
         public void toGdoaSettingFile(string filename)
         {   
             // If serialization fails, toGdoaSettingTxt gives "", so an empty file is written;
             // loading it later goes through the fallback in initGdoaSettingTxt and yields
             // defaults.
             string txt=toGdoaSettingTxt();
             IO.write_file_utf8(filename,txt);
         }
         
         public string toGdoaSettingTxt()
         {
              try
              {
                 return ClassSerializers.Object2String(this,false);
              }catch(Exception)
              {
                 return "";
              }
         }

    }
         
     
      public class SiteMsg
      {
          public int sitetype;
          public string  sitename;
          public string  siteurl;
          public string sitecontent;
          
          public SiteMsg()
          {
              sitetype=0;
              sitename="";
              siteurl="";
              sitecontent="";
              init();
          }
          
          /// <summary>
          /// Values are taken as given, so null strings passed here stay null, unlike the
          /// parameterless constructor, which always leaves empty strings.
          /// </summary>
          public SiteMsg(int sitetype,string sitename,string siteurl,string sitecontent)
          {
              this.sitetype=0;
              this.sitename="";
              this.siteurl="";
              this.sitecontent="";
              this.sitetype=sitetype;
              this.sitename=sitename;
              this.siteurl=siteurl;
              this.sitecontent=sitecontent;
          }
          
          public void init(){
              this.sitetype=0;
              this.sitename="";
              this.siteurl="";
              this.sitecontent="";
              }
          /// <summary>
          /// Copies all four fields into a new object; the strings are immutable, so the copy can
          /// be edited without affecting the source.
          /// </summary>
          public SiteMsg Clone()
          {
              SiteMsg ret=new SiteMsg();
              ret.sitetype=this.sitetype;
              ret.sitename=this.sitename;
              ret.siteurl=this.siteurl;
              ret.sitecontent=this.sitecontent;
              return ret;
          }
      }
}
