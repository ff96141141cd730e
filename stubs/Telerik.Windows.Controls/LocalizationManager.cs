// Stand-in for Telerik.Windows.Controls' LocalizationManager: the controls' own message texts by key.
using System.Collections.Generic;
using System.Resources;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// Looks a key up in Manager.ResourceManager when one is set, then in the stand-in's own English
    /// texts; an unknown key comes back as itself.
    /// </summary>
    public class LocalizationManager
    {
        private static readonly Dictionary<string, string> Texts = new Dictionary<string, string>
        {
            ["ImageEditor_TheFileCannotBeOpened"] = "The file cannot be opened.",
            ["ImageEditor_UnsupportedFileFormat"] = "The file format is not supported.",
            ["ImageEditor_TheFileIsLocked"] = "The file is in use by another program.",
            ["UnableToFindFormatProviderForExtension"] = "No image format provider for extension"
        };

        public static LocalizationManager Manager { get; set; } = new LocalizationManager();

        public ResourceManager ResourceManager { get; set; }

        public virtual string GetStringOverride(string key)
        {
            var fromResources = ResourceManager?.GetString(key);
            if (fromResources != null) return fromResources;
            return Texts.TryGetValue(key, out var text) ? text : key;
        }

        public static string GetString(string key) => Manager.GetStringOverride(key);
    }
}
