/*
 * Wraps a multi-language provider created for one language and returns its strings by group and
 * key, turning literal "\n" sequences into line breaks.
 */
using BELVIFEN.MultiLanguage;
using System;
using System.Text;

namespace ValdaLor
{
    public class SystemResource
    {
        private XmlFileSource _xmlFileSource = null;
        private MultiLanguageProvider _languageProvider = null;

        public SystemResource(string CurrentLanguage)
        {
            _xmlFileSource = LanguageFactory.CreateXmlFileSource(CurrentLanguage);
            _languageProvider = LanguageFactory.CreateLanguageProvider(_xmlFileSource, CurrentLanguage);
        }

        public string GetString(string groupName, string key)
        {
            // Blank arguments, or a missing provider, return "" without a lookup.
            if (_languageProvider == null || groupName == "" || key == "")
                return "";

            string sRet = null;
            sRet = _languageProvider.GetString(groupName, key);

            if (sRet != "")
                sRet = sRet.Replace("\\n", Environment.NewLine);

            return sRet;
        }
    }
}
