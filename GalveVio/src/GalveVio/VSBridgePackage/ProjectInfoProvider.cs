/*
 * A registry of debug information keyed by an executable string, reached through a static instance
 * set in the constructor.
 */
using System;
using System.Collections.Generic;
using GalveVio.VSBridgePackage;

namespace GalveVio.VSBridgePackage
{
    public class ProjectInfoProvider
    {
        static ProjectInfoProvider _ProjectInfoProvider;
        Dictionary<String, ProjectDebugInformation> _Projects = new Dictionary<String,ProjectDebugInformation>();

        static ProjectInfoProvider()
        {
        }

        /// <summary>
        /// Each construction overwrites the static instance, so GetInstance returns the newest
        /// object, or null before any has been built.
        /// </summary>
        internal ProjectInfoProvider()
        {
            _ProjectInfoProvider = this;
        }

        public static ProjectInfoProvider GetInstance()
        {
            return _ProjectInfoProvider;
        }

        public bool GetProjectProperties(String exec, out ProjectDebugInformation debugInfo)
        {           
            // When the key is absent this returns false and debugInfo holds null.
            return _Projects.TryGetValue(exec, out debugInfo);
        }

        internal void RegisterProject(String exec, ProjectDebugInformation debugInfo)
        {
            // Dictionary.Add throws ArgumentException if the same key is registered twice.
            _Projects.Add(exec, debugInfo);
        }

        internal void ReleaseProject(String exec)
        {
            // Removing a key that is not present does nothing.
            _Projects.Remove(exec);
        }
    }
}
