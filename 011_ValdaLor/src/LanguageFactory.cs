/*
 * Builds the multi-language objects from the application's base folder: one method opens the XML
 * files in Resource\<language>, the other makes a provider and sets its current language.
 */
using BELVIFEN.MultiLanguage;
using System;
using System.IO;

namespace ValdaLor
{
    public class LanguageFactory
    {
        public static XmlFileSource CreateXmlFileSource(string CurrentLanguage)
        {
            // "en", for example, gives <BaseDirectory>\Resource\en.
            string LanguageDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resource\\" + CurrentLanguage);
            // A missing folder fails here, with the full path in the message.
            if (!Directory.Exists(LanguageDir))
            {
                throw new Exception("Lost Folder：" + LanguageDir);
            }
            try
            {
                return new XmlFileSource(LanguageDir, ".xml");
            }
            catch (Exception ex)
            {
                // The new exception carries only the inner message, not the inner exception.
                throw new Exception("Fail to Load [XmlFileSource]：" + ex.Message);
            }
        }

        public static MultiLanguageProvider CreateLanguageProvider(ILanguagePackageSource LanguageSource, string CurrentLanguage)
        {
            try
            {
                MultiLanguageProvider provider = new MultiLanguageProvider(LanguageSource);
                // Errors from construction or from this call are wrapped the same way.
                provider.SetCurrentLanguage(CurrentLanguage);
                return provider;
            }
            catch (Exception ex)
            {
                throw new Exception("Fail to Set [MultiLanguageProvider]：" + ex.Message);
            }
        }
    }
}
