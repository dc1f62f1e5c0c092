using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace adnetaspcs1
{
	public class WebForm1 : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label Label1;
		protected System.Web.UI.WebControls.Label Label2;
		protected System.Web.UI.WebControls.Label Label3;
		protected System.Web.UI.WebControls.Label Label4;
		protected System.Web.UI.WebControls.TextBox CustomPath;
		protected System.Web.UI.WebControls.Label Label5;
		protected System.Web.UI.WebControls.Button Button1;
		protected System.Web.UI.WebControls.TextBox ResultStatus;
		protected System.Web.UI.WebControls.Label Label6;
		protected System.Web.UI.WebControls.DropDownList PackageType;
		protected System.Web.UI.WebControls.CheckBoxList ItemsToPackage;
		protected System.Web.UI.WebControls.HyperLink DownloadPackage;
	
		private void Page_Load(object sender, System.EventArgs e)
		{
		}

		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			// 
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.Button1.Click += new System.EventHandler(this.Button1_Click);
			this.Load += new System.EventHandler(this.Page_Load);
		}

		private void Button1_Click(object sender, System.EventArgs e)
		{
			CADNet.ADNet ADObj = new CADNet.ADNet();
			int ret;
			string more="";

			DownloadPackage.Enabled=false;

			//Always use getTempFileName to get the script,
			//  it locks the file name and that is required for script 
			//  support
			string tmppath=System.IO.Path.GetTempFileName();			
			string tempfile=tmppath;
			tmppath=System.IO.Path.GetFileName(tmppath);
			tmppath="c:\\inetpub\\wwwroot\\adpackages\\"+tmppath;

			string scriptpath,zippath,exepath;
			
			scriptpath=tmppath;
			zippath=tmppath;
			exepath=tmppath;
			
			scriptpath=System.IO.Path.ChangeExtension(scriptpath,".adx");
			zippath=System.IO.Path.ChangeExtension(zippath,".zip");
			exepath=System.IO.Path.ChangeExtension(exepath,".exe");

			//get the string of files to zip up, they are space seperated
			//and include any paths.  The second zip argument is set to false
			//to cause them to be included with no paths.  We use no paths
			//to eliviate problems with lower case drive letters.
			string zipstring="";
			if(ItemsToPackage.Items[0].Selected==true)
			{
				zipstring+="c:\\inetpub\\wwwroot\\datafiles\\text1.txt";
			}

			if(ItemsToPackage.Items[1].Selected==true)
			{
				if(zipstring.Length>0)
				{
					zipstring+=" ";
				}
				zipstring+="c:\\inetpub\\wwwroot\\datafiles\\text2.txt";				
			}
		
			if(ItemsToPackage.Items[2].Selected==true)
			{
				if(zipstring.Length>0)
				{
					zipstring+=" ";
				}
				zipstring+="c:\\inetpub\\wwwroot\\datafiles\\Doc1.rtf";				
			}

			if(ItemsToPackage.Items[3].Selected==true)
			{
				if(zipstring.Length>0)
				{
					zipstring+=" ";
				}
				zipstring+="c:\\inetpub\\wwwroot\\datafiles\\Doc2.rtf";				
			}


			//zip the items;
			more="Nothing was zipped";
			ret=(int)ADObj.ZIPByString(zipstring,false,zippath);
			if((int)CADNet.ADNet.ADRESPONSE.SUCCESS==ret)
			{
				more="Script Not Created";
				//create script object;
				ret=ADObj.CreateADScript(scriptpath);
			}

			//The exe filename is where the package will end up on the recipients system
			if((int)CADNet.ADNet.ADRESPONSE.SUCCESS==ret)
			{
				more="Could Not set script Element: ADK_EXEFILENAME";
				ret=ADObj.SetADString(scriptpath,(int)CADNet.ADNet.ADSCRIPT.ADK_EXEFILENAME,exepath);
			}

			//The zip filename is where we put the zipped items we want them installed into.
			if((int)CADNet.ADNet.ADRESPONSE.SUCCESS==ret)
			{
				more="Could Not set script Element: ADK_ZIPFILENAME";
				ret=ADObj.SetADString(scriptpath,(int)CADNet.ADNet.ADSCRIPT.ADK_ZIPFILENAME,zippath);
			}

			if((int)CADNet.ADNet.ADRESPONSE.SUCCESS==ret )
			{
				more="Could Not set script Element: ADK_PKGTYPE";
				//sets the package type;
				if(PackageType.SelectedIndex==0)
				{
					ret=ADObj.SetADInt(scriptpath,(int)CADNet.ADNet.ADSCRIPT.ADK_PKGTYPE,(int)CADNet.ADNet.ADPKGTYPE.ADPKG_FULL);
				}
				else
				{
					ret=ADObj.SetADInt(scriptpath,(int)CADNet.ADNet.ADSCRIPT.ADK_PKGTYPE,(int)CADNet.ADNet.ADPKGTYPE.ADPKG_MIN);
				}
			}

			if((int)CADNet.ADNet.ADRESPONSE.SUCCESS==ret)
			{
				//allow the script to ask for the installation path
				more="Could Not set script Element: ADK_PROMPTFORCUSTOM";
				ret=ADObj.SetADInt(scriptpath,(int)CADNet.ADNet.ADSCRIPT.ADK_PROMPTFORCUSTOM,1);
			}			
			
			if((int)CADNet.ADNet.ADRESPONSE.SUCCESS==ret)
			{
				//allow the user to select the installation path
				more="Could Not set script Element: ADK_CUSTOMPATH";
				ret=ADObj.SetADString(scriptpath,(int)CADNet.ADNet.ADSCRIPT.ADK_CUSTOMPATH,CustomPath.Text);
			}

			if((int)CADNet.ADNet.ADRESPONSE.SUCCESS==ret)
			{
				//the user interface will show at the customize dialog.
				more="Could Not set script Element: ADK_UITYPE";
				ret=ADObj.SetADInt(scriptpath,(int)CADNet.ADNet.ADSCRIPT.ADK_UITYPE,(int)CADNet.ADNet.ADUITYPE.ADUI_CUSTOMIZE);
			}

			if((int)CADNet.ADNet.ADRESPONSE.SUCCESS==ret)
			{
				//set a modifier title and default title
				int mbase=(int)CADNet.ADNet.ADSCRIPT.MEMODIFIER_MIN;
				more="Could Not set script Element: MEMODIFIER_ACTION";
				//This modifier will determine what to do when the dialog is active
				ret=ADObj.SetADInt(scriptpath,mbase,(int)CADNet.ADNet.ADMEASSIGN.MEA_UIMOD_OVERRIDE);
				if((int)CADNet.ADNet.ADRESPONSE.SUCCESS==ret)
				{
					//The string modifier is the title of the package
					more="Could Not set script Element: MEMODIFIER_TITLE";
					ret=ADObj.SetADString(scriptpath,mbase+1,"My Custom Active Delivery Package");
				}
			}			

			if((int)CADNet.ADNet.ADRESPONSE.SUCCESS==ret)
			{
				more="";

				//have them set to defaults0 for website use
				ret=ADObj.CreateADPackageEx(scriptpath,false,(int)CADNet.ADNet.ADDLREVENT.DLR_CREATE,(int)CADNet.ADNet.ADOSTYPE.AD_WIN32,(int)CADNet.ADNet.ADMEPACK.ADUSE_EXTERN,ref more);
			}

			System.IO.File.Delete(tmppath);
			System.IO.File.Delete(zippath);
			System.IO.File.Delete(scriptpath);
			System.IO.File.Delete(tempfile);
			
			if((int)CADNet.ADNet.ADRESPONSE.SUCCESS==ret)
			{
				DownloadPackage.Enabled=true;
				//set the complete filename of the exe to put in the link
				//change lower case to make sure it works on the path.
				string baseadd=Request.RawUrl;
				baseadd=baseadd.ToLower();

				baseadd=baseadd.Replace("adnetaspcs1/webform1.aspx",@"adpackages/");

				DownloadPackage.NavigateUrl=baseadd+System.IO.Path.GetFileName(exepath);				
				ResultStatus.Text=((CADNet.ADNet.ADRESPONSE)ret).ToString();
			}
			else
			{
				System.IO.File.Delete(exepath);
				ResultStatus.Text=((CADNet.ADNet.ADRESPONSE)ret).ToString()+" More Info: <"+more+">";
			}

		}
	}
}
