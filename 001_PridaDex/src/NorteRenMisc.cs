/*
 * Builds paths under the user's application data folder and reports whether the code runs inside
 * an ASP.NET request. GetRealFileName moves a file name into the data folder, creating that folder
 * when it is missing.
 */
using System;
using System.IO;
using System.Web;

namespace PridaDex
{
    public static class NorteRenMisc
    {
        public static string GetRealFileName(string fileName)
        {
            string folder = GetNorteRenDataFolder();
            // Only the file-name part of the input is kept, so any directory in it is dropped; for
            // example, C:\x\a.xml becomes the data folder followed by a.xml.
            string real   = folder + Path.GetFileName(fileName);
            
            if (Directory.Exists(folder))
                return real;

            try
            {
                Directory.CreateDirectory(folder);
            }
            catch (Exception)
            {
                // If the folder cannot be created, the caller's original path is returned
                // unchanged.
                return fileName;
            }

            return real;
        }

        public static string GetNorteRenDataFolder()
        {
            // The result ends with a directory separator, so file names can be appended directly.
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "NorteRen for Visual Studio") + Path.DirectorySeparatorChar;
        }

        public static string GetNorteRenCollectionsFolder()
        {
            return GetNorteRenDataFolder() + @"Collections\";
        }
        
        public static string GetNorteRenForDelphiDataFolder()
        {
            return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\NorteRen\";
        }

        public static bool IsAspNetApp()
        {
            return HttpContext.Current != null;
        }

        public static string AspNetAppRoot()
        {
            HttpContext context = HttpContext.Current;

            // Outside a request this returns an empty string rather than null.
            return (context != null) ? context.Server.MapPath(context.Request.ApplicationPath) : string.Empty;
        }
    }
}
