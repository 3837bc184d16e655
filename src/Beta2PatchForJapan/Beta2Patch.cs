/*
 * Looks up four installed component paths through the Windows Installer COM object and copies
 * replacement files from the working directory over files found there. Main resolves each path
 * from one product code plus a component code. Overwrite then builds the target path and copies
 * only when that file already exists.
 */
using System;
using System.ComponentModel;
using System.IO;
using Microsoft.VisualBasic;

namespace Beta2PatchForJapan
{
	class Beta2Patch
	{		
		private const string _prodID = "{758F43F0-2E79-4B98-82AD-566588A66548}";
		private const string _vbID = "{5233597F-6238-4A25-85CE-6CFD94C28F98}";
		private const string _csID = "{AD0AC7C2-FFB3-46A1-86F8-A0B822401E55}";
		private const string _startHereID = "{6CC980F8-BD7D-4324-A720-69915A18F376}";
		private const string _quickStartID = "{6E1CEB40-1303-4A6F-B335-4C518EFFE09A}";

		public static void Main(string[] args)
		{
			// Late-bound COM creation, so the interop type is reached through a cast.
			WindowsInstaller.Installer	installer = Interaction.CreateObject("WindowsInstaller.Installer", "") as WindowsInstaller.Installer;
			string						vbPath = installer.get_ComponentPath(_prodID, _vbID);
			string						csPath = installer.get_ComponentPath(_prodID, _csID);
			string						startHerePath = installer.get_ComponentPath(_prodID, _startHereID);
			string						quickStartPath = installer.get_ComponentPath(_prodID, _quickStartID);
		
			Overwrite(vbPath, "web.config", "vb-web.config");
			Overwrite(csPath, "Web.config", "cs-web.config");
			// An empty additionalPath makes the component path itself the copy target.
			Overwrite(startHerePath, String.Empty, "StartHere.htm");
			Overwrite(quickStartPath, "web.config", "quickstart-web.config");
		}
	
		static void Overwrite(string basePath, string additionalPath, string fileToCopy)
		{
			if ((basePath != null) && (basePath != String.Empty))
			{
				string newPath = basePath;
				if (additionalPath != String.Empty)
				{
					// Adds a separator only when missing, so "C:\a" and "C:\a\" both give
					// "C:\a\web.config".
					if (newPath[newPath.Length - 1] != '\\')
						newPath += "\\";
					newPath += additionalPath;
				}
				if (File.Exists(newPath))
				{
					FileAttributes attrOld = File.GetAttributes(newPath);
					// Clearing ReadOnly first lets File.Copy overwrite the target, since a
					// read-only destination makes the copy throw.
					File.SetAttributes(newPath, attrOld & ~FileAttributes.ReadOnly);
					// fileToCopy is relative, so it resolves against the current working
					// directory.
					File.Copy(fileToCopy, newPath, true);
					File.SetAttributes(newPath, attrOld & ~FileAttributes.ReadOnly);
				}
			}
		}
		
	}
}
