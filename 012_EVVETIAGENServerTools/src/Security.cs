/*
 * Encrypts or decrypts the connectionStrings and appSettings sections of a desktop or web
 * configuration file, and reports whether either section is encrypted. The public toggle methods
 * pass a section name to a private helper. That helper opens the file, switches the section's
 * protection only when it is unlocked and its state differs from the request, and saves only when
 * something changed. The web flag chooses between the executable's config and a web.config, with a
 * default location when no path is given. Failures, including a file that cannot be opened, reach
 * the caller as exceptions.
 */
using System;
using System.Configuration;
using System.Windows.Forms;

namespace EVVETIA.GEN.Server.Tools
{
    public static class Security
    {
        // Connection String Encryption and Decryption
        public static void ToggleConnectionStringProtection(string pathName, bool protect, bool web)
        {
            try
            {
                ToggleConfigurationSectionProtection(pathName, "connectionStrings", protect, web);
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        public static void ToggleAppSettingsSectionProtection(string pathName, bool protect, bool web)
        {
            try
            {
                ToggleConfigurationSectionProtection(pathName, "appSettings", protect, web);
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Returns true if either section is encrypted, but only when both sections exist. For
        /// example, if connectionStrings is protected and appSettings is absent, the result is
        /// false.
        /// </summary>
        public static bool IsConfigFileProtected(string pathName, bool web)
        {
            System.Configuration.Configuration Configs = null;
            ConfigurationSection ConnectionStringsSection = null, AppSettingsSection = null;
            Exception ex;

            try
            {
                Configs = OpenConfigFile(pathName, web);
                if (Configs != null)
                {

                    ConnectionStringsSection = Configs.GetSection("connectionStrings");
                    AppSettingsSection = Configs.GetSection("appSettings");
                    if (ConnectionStringsSection != null && AppSettingsSection != null)
                    {
                        return (ConnectionStringsSection.SectionInformation.IsProtected || AppSettingsSection.SectionInformation.IsProtected);
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    // OpenConfigFile returns null only if the configuration manager gives no
                    // object back, so this reports that case as a missing file.
                    ex = new Exception("Cannot find Configuration file: " + pathName);
                    throw ex;
                }
            }
            catch (Exception ecp)
            {
                ex = ecp;
                throw ex;
            }
        }

        //Private functions
        private static void ToggleConfigurationSectionProtection(string pathName, string configSection, bool protect, bool web)
        {
            System.Configuration.Configuration configs = null;
            ConfigurationSection configSectionObj = null;
            bool changesMade = false;
            Exception ex;

            try
            {
                configs = OpenConfigFile(pathName, web);
                if (configs != null)
                {
                    changesMade = false;
                    // A missing section yields null here, and ToggleSectionProtection then returns
                    // false, so nothing is saved.
                    configSectionObj = configs.GetSection(configSection);
                    changesMade = ToggleSectionProtection(configSectionObj, protect);
                    if (changesMade)
                    {
                        // ForceSave makes Save write this section out even if it was not otherwise
                        // modified, so its new encrypted or decrypted form reaches the file.
                        configSectionObj.SectionInformation.ForceSave = true;
                        configs.Save();
                    }
                }
                else
                {
                    ex = new Exception("Cannot find configuration file: " + pathName);
                    throw ex;
                }
            }
            catch (Exception ecp)
            {
                ex = ecp;
                throw ex;
            }
        }

        private static System.Configuration.Configuration OpenConfigFile(string pathName, bool web)
        {
            System.Configuration.Configuration configs = null;

            try
            {
                // When web is false, pathName is an executable path, and its .config file is
                // opened. When web is true, pathName is a virtual path read from the site root.
                if(web == false)
                {
                    // non web-site
                    if (string.IsNullOrEmpty(pathName))
                    {
                        // With no path given, this falls back to the running program's own
                        // executable, so its config file is the one opened.
                        pathName = Application.ExecutablePath;
                    }

                    // as desktop application
                    configs = System.Configuration.ConfigurationManager.OpenExeConfiguration(pathName);
                }
                else
                {
                    // web-site
                    if (string.IsNullOrEmpty(pathName))
                    {
                        // "~" opens the web.config at the root of the current web application.
                        configs = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration("~");
                    }
                    else
                    {
                        // format /path/config from root
                        configs = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(pathName);
                    }
                }
            }
            catch (Exception ecp)
            {
                throw ecp;
            }
            return configs;
        }

        /// <summary>
        /// Returns true only when this call actually encrypted or decrypted the section. Null,
        /// locked, or already-matching sections give false.
        /// </summary>
        private static bool ToggleSectionProtection(ConfigurationSection oSection, bool protect)
        {
            // This is the Windows DPAPI-backed provider that ships with .NET, so the encrypted
            // section is tied to that machine or user.
            string provider = "DataProtectionConfigurationProvider";
            bool changed = false;

            try
            {
                if (oSection != null)
                {
                    // only if config section is not locked (i.e. ignored by server because the file level was locked
                    if (oSection.ElementInformation.IsLocked == false && oSection.SectionInformation.IsLocked == false)
                    {
                        // Locked sections fall through with changed still false, because the
                        // server ignores settings on a section locked at a higher level.
                        if (protect)
                        {
                            // turn on protection
                            if (oSection.SectionInformation.IsProtected == false)
                            {
                                changed = true;
                                oSection.SectionInformation.ProtectSection(provider);
                            }
                        }
                        else
                        {
                            // remove protection
                            if (oSection.SectionInformation.IsProtected)
                            {
                                changed = true;
                                oSection.SectionInformation.UnprotectSection();
                            }
                        }
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ecp)
            {
                throw ecp;
            }

            return changed;
        }
    }
}
