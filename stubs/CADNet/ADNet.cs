// Stand-in for CADNet.ADNet, the outside packaging component that both pages call, which
// can't be had here. The real one builds a self-extracting installer; this one writes the
// package as a plain zip that holds what would be packed: the zipped files and the script.
// Paths may be c:\... ones mapped by MONO_IOMAP, which File.Exists does not see: whether a
// file is there is learned by opening it.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;

namespace CADNet
{
	public class ADNet
	{
		public enum ADRESPONSE { SUCCESS = 0, NO_FILES, FILE_NOT_READ, FILE_NOT_WRITTEN, SCRIPT_NOT_FOUND, ELEMENT_MISSING, ZIP_NOT_READ }
		public enum ADSCRIPT { ADK_PKGTYPE = 0, ADK_ZIPFILENAME = 100, ADK_EXEFILENAME = 101, ADK_UITYPE = 200, ADK_CUSTOMPATH = 203, ADK_PROMPTFORCUSTOM = 204, MEMODIFIER_MIN = 70000 }
		public enum ADPKGTYPE { ADPKG_FULL = 0, ADPKG_MIN = 1 }
		public enum ADUITYPE { ADUI_CUSTOMIZE = 2 }
		public enum ADMEASSIGN { MEA_UIMOD_OVERRIDE = 1 }
		public enum ADDLREVENT { DLR_CREATE = 0 }
		public enum ADOSTYPE { AD_WIN32 = 0 }
		public enum ADMEPACK { ADUSE_EXTERN = 2048 }

		//files is space separated; entries are named by file name alone unless keepPaths.
		public ADRESPONSE ZIPByString(string files, bool keepPaths, string zipFile)
		{
			string[] names = files.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
			if (names.Length == 0)
				return ADRESPONSE.NO_FILES;
			var entries = new Dictionary<string, byte[]>();
			try
			{
				foreach (string name in names)
					entries[keepPaths ? name : Path.GetFileName(name)] = File.ReadAllBytes(name);
			}
			catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
			{
				return ADRESPONSE.FILE_NOT_READ;
			}
			return WriteZip(zipFile, entries);
		}

		public int CreateADScript(string scriptFile)
		{
			try
			{
				File.WriteAllText(scriptFile, "");
			}
			catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
			{
				return (int)ADRESPONSE.FILE_NOT_WRITTEN;
			}
			return (int)ADRESPONSE.SUCCESS;
		}

		public int SetADString(string scriptFile, int element, string value)
		{
			List<string> lines;
			if (!ReadScript(scriptFile, out lines))
				return (int)ADRESPONSE.SCRIPT_NOT_FOUND;
			lines.RemoveAll(line => line.StartsWith(element + "="));
			lines.Add(element + "=" + value);
			File.WriteAllLines(scriptFile, lines);
			return (int)ADRESPONSE.SUCCESS;
		}

		public int SetADInt(string scriptFile, int element, int value)
		{
			return SetADString(scriptFile, element, value.ToString());
		}

		//writes the package at the script's ADK_EXEFILENAME: the entries of its ADK_ZIPFILENAME and the script.
		public int CreateADPackageEx(string scriptFile, bool wait, int downloadEvent, int osType, int mePack, ref string moreInfo)
		{
			List<string> lines;
			if (!ReadScript(scriptFile, out lines))
			{
				moreInfo = "Script not found: " + scriptFile;
				return (int)ADRESPONSE.SCRIPT_NOT_FOUND;
			}
			var script = new Dictionary<int, string>();
			foreach (string line in lines)
			{
				int split = line.IndexOf('=');
				script[int.Parse(line.Substring(0, split))] = line.Substring(split + 1);
			}
			foreach (ADSCRIPT element in new ADSCRIPT[] { ADSCRIPT.ADK_ZIPFILENAME, ADSCRIPT.ADK_EXEFILENAME })
			{
				if (!script.ContainsKey((int)element))
				{
					moreInfo = "Script has no " + element;
					return (int)ADRESPONSE.ELEMENT_MISSING;
				}
			}
			var entries = new Dictionary<string, byte[]>();
			try
			{
				using (var zip = new ZipArchive(File.OpenRead(script[(int)ADSCRIPT.ADK_ZIPFILENAME])))
				{
					foreach (ZipArchiveEntry entry in zip.Entries)
					{
						var content = new MemoryStream();
						using (Stream stream = entry.Open())
							stream.CopyTo(content);
						entries[entry.FullName] = content.ToArray();
					}
				}
			}
			catch (Exception e) when (e is IOException || e is UnauthorizedAccessException || e is InvalidDataException)
			{
				moreInfo = "Zip not read: " + e.Message;
				return (int)ADRESPONSE.ZIP_NOT_READ;
			}
			entries[Path.GetFileName(scriptFile)] = File.ReadAllBytes(scriptFile);
			ADRESPONSE written = WriteZip(script[(int)ADSCRIPT.ADK_EXEFILENAME], entries);
			if (written != ADRESPONSE.SUCCESS)
				moreInfo = "Package not written";
			return (int)written;
		}

		private static bool ReadScript(string scriptFile, out List<string> lines)
		{
			try
			{
				lines = new List<string>(File.ReadAllLines(scriptFile));
				return true;
			}
			catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
			{
				lines = null;
				return false;
			}
		}

		private static ADRESPONSE WriteZip(string zipFile, Dictionary<string, byte[]> entries)
		{
			try
			{
				using (var zip = new ZipArchive(File.Create(zipFile), ZipArchiveMode.Create))
				{
					foreach (KeyValuePair<string, byte[]> entry in entries)
					{
						using (Stream stream = zip.CreateEntry(entry.Key).Open())
							stream.Write(entry.Value, 0, entry.Value.Length);
					}
				}
			}
			catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
			{
				return ADRESPONSE.FILE_NOT_WRITTEN;
			}
			return ADRESPONSE.SUCCESS;
		}
	}
}
