// Stand-in for Microsoft.Web.Administration, which needs IIS and is not served by any registry here.
// It reads a file in IIS's applicationHost.config format (configuration/system.applicationHost/sites
// with site, application and virtualDirectory elements) whose path the appSetting
// ORWEB_APPLICATIONHOST_CONFIG names, relative to the working directory. Only the members that
// orAspWebRoot calls are here.
//
// Finding the running site: IIS names HostingEnvironment.SiteName after the site in that file, but
// Mono's host sets it to a generated id (the ApplicationID). The site named by the appSetting
// ORWEB_IIS_SITE is therefore answered under HostingEnvironment.SiteName as its "name", so that
// looking the site up by SiteName finds it.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using AppSettings = System.Configuration.ConfigurationManager;

namespace Microsoft.Web.Administration
{
    public static class WebConfigurationManager
    {
        /// <summary>The section at a path such as "system.applicationHost/sites", or null.</summary>
        public static ConfigurationSection GetSection(string sectionPath)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(Path.GetFullPath(AppSettings.AppSettings["ORWEB_APPLICATIONHOST_CONFIG"]));
            XmlElement section = doc.DocumentElement.SelectSingleNode(sectionPath) as XmlElement;
            return section == null ? null : new ConfigurationSection(section);
        }
    }

    public class ConfigurationElement
    {
        private readonly XmlElement mElement;

        internal ConfigurationElement(XmlElement element)
        {
            mElement = element;
        }

        /// <summary>The attribute's value, or null where the element has no such attribute.</summary>
        public object this[string attributeName]
        {
            get
            {
                if (!mElement.HasAttribute(attributeName))
                    return null;
                string value = mElement.GetAttribute(attributeName);
                if (attributeName == "name" && mElement.Name == "site"
                    && value == AppSettings.AppSettings["ORWEB_IIS_SITE"])
                    return System.Web.Hosting.HostingEnvironment.SiteName;
                return value;
            }
        }

        /// <summary>The element's default collection: its child elements.</summary>
        public ConfigurationElementCollection GetCollection()
        {
            List<ConfigurationElement> children = new List<ConfigurationElement>();
            foreach (XmlNode child in mElement.ChildNodes)
            {
                if (child is XmlElement)
                    children.Add(new ConfigurationElement((XmlElement)child));
            }
            return new ConfigurationElementCollection(children);
        }
    }

    public class ConfigurationSection : ConfigurationElement
    {
        internal ConfigurationSection(XmlElement element) : base(element)
        {
        }
    }

    public class ConfigurationElementCollection : IEnumerable
    {
        private readonly List<ConfigurationElement> mElements;

        internal ConfigurationElementCollection(List<ConfigurationElement> elements)
        {
            mElements = elements;
        }

        public IEnumerator GetEnumerator()
        {
            return mElements.GetEnumerator();
        }
    }
}
