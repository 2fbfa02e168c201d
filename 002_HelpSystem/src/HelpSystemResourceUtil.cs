/*
 * Looks up the viewer's localized strings by id through one shared ResourceManager. The manager
 * picks the resource set for the current UI culture and gives null for an id it does not hold.
 */
using System.Resources;

namespace HelpSystem
{
    /// <summary>
    /// The viewer's strings, from HelpSystemResource.restext
    /// </summary>
    static class HelpSystemResourceUtil
    {
        static readonly ResourceManager m_Resource = new ResourceManager("HelpSystem.HelpSystemResource", typeof(HelpSystemResourceUtil).Assembly);

        public static string GetString(string id)
        {
            return m_Resource.GetString(id);
        }
    }
}
