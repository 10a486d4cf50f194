/*
 * Loads every language file of a directory into memory, keyed by language name, and serves texts
 * from whichever language is chosen as current. XmlFileSource parses all files once in its
 * constructor and hands out its dictionaries through ILanguagePackageSource. MultiLanguageProvider
 * keeps one of those dictionaries after SetCurrentLanguage and answers GetString by its (group,
 * key) pair. GetString may be called before any language is set.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;

// The language library the screens read their texts from (LanguageFactory, SystemResource): the language files
// Resource\<language>\*.xml, each <Language name="en-us"> holding <Group name="..."><Text key="...">text</Text></Group>.
namespace BELVIFEN.MultiLanguage
{
    public interface ILanguagePackageSource
    {
        /// <summary>
        /// 指定語言的所有字串(群組, 鍵 → 文字)；無此語言時為 null
        /// </summary>
        Dictionary<Tuple<string, string>, string> GetPackage(string language);
    }

    public class XmlFileSource : ILanguagePackageSource
    {
        /// <summary>
        /// Language names match regardless of case, so "EN-US" and "en-us" share one package; the
        /// (group, key) tuples inside a package compare case-sensitively.
        /// </summary>
        private readonly Dictionary<string, Dictionary<Tuple<string, string>, string>> _packages =
            new Dictionary<string, Dictionary<Tuple<string, string>, string>>(StringComparer.OrdinalIgnoreCase);

        public XmlFileSource(string directory, string extension)
        {
            foreach (string file in Directory.GetFiles(directory, "*" + extension))
            {
                XElement root = XDocument.Load(file).Root;
                string language = (string)root.Attribute("name") ?? "";
                // Files that declare the same language merge into one package, and a later file
                // overwrites a duplicate group and key. A root without a name attribute files its
                // texts under the empty language name.
                if (!_packages.TryGetValue(language, out var package))
                    _packages[language] = package = new Dictionary<Tuple<string, string>, string>();
                foreach (XElement group in root.Elements("Group"))
                    foreach (XElement text in group.Elements("Text"))
                        package[Tuple.Create((string)group.Attribute("name"), (string)text.Attribute("key"))] = text.Value;
            }
        }

        public Dictionary<Tuple<string, string>, string> GetPackage(string language)
        {
            return _packages.TryGetValue(language, out var package) ? package : null;
        }
    }

    public class MultiLanguageProvider
    {
        private readonly ILanguagePackageSource _source;
        private Dictionary<Tuple<string, string>, string> _package;

        public MultiLanguageProvider(ILanguagePackageSource source)
        {
            _source = source;
        }

        public void SetCurrentLanguage(string language)
        {
            // An unknown language throws before the assignment, so the previously chosen package
            // stays current.
            _package = _source.GetPackage(language) ?? throw new Exception("Language not found: " + language);
        }

        /// <summary>
        /// 目前語言中群組 groupName 的 key 文字；沒有時為 ""
        /// </summary>
        public string GetString(string groupName, string key)
        {
            return _package != null && _package.TryGetValue(Tuple.Create(groupName, key), out string text) ? text : "";
        }
    }
}
