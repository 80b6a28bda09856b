/*
 * A code DOM provider bound to one VSProject, which it releases on disposal; its CodeDomProvider
 * property returns null.
 */
using System;
using Microsoft.VisualStudio.Designer.Interfaces;
using VSLangProj;

namespace GalveVio.VSBridgePackage
{
    internal partial class VSMDGlueProvider : IVSMDCodeDomProvider, IDisposable
    {
        VSProject vsproject;

        public VSMDGlueProvider(VSProject project)
        {
            // Rejecting null here guarantees vsproject is set until Dispose clears it.
            if (project == null)
                throw new ArgumentNullException("project");

            this.vsproject = project;
        }

        private void ReferencesEvents_ReferenceAdded(Reference reference)
        {
        }

        private void ReferencesEvents_ReferenceRemoved(Reference reference)
        {
        }

        public void Dispose()
        {
            // Dropping the reference lets the project object be collected.
            vsproject = null;
        }

        #region IVSMDCodeDomProvider Members

        object IVSMDCodeDomProvider.CodeDomProvider
        {
            get
            {
                return null;
            }
        }

        #endregion
    }
}
