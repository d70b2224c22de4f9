/*
 * Holds one available language: display name, language file, help file, LCID and a language code
 * taken from the file's extension, all fixed at construction.
 */
using System;
using System.IO;

namespace PWUtil.Language.Classes
{
    public class LanguageDescription
    {
        public readonly string FileName;
        public readonly string FileExtension;
        public readonly string HelpFileName;
        public readonly int LCID;
        private string m_Name = "";

        internal LanguageDescription(string name, string filename, string helpfilename, int lcid, string extension="")
        {            
            m_Name = name;
            FileName = filename;
            // An explicit extension serves entries without a file; otherwise the file's extension
            // is uppercased and its dot removed, so App.eng gives ENG and a file without extension
            // gives an empty code.
            if (extension != "")
            {
                FileExtension = extension;
            }
            else {
                FileExtension = Path.GetExtension(filename).ToUpper();
                if (FileExtension != "")
                {
                    FileExtension = FileExtension.Substring(1);
                }
            }
            HelpFileName = helpfilename;
            LCID = lcid;
        }
        public string Name
        {
            get { return m_Name; }
        }
    }
}
