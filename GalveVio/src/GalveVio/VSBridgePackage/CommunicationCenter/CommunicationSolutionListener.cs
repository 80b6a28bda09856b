using System;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Shell.Interop;

namespace GalveVio.VSBridgePackage.CommunicationCenter
{
    /// <summary>
    /// Only OnAfterOpenSolution does work. Every other event returns S_OK, so this listener never
    /// vetoes or delays solution and project changes.
    /// </summary>
    public class CommunicationSolutionListener : IVsSolutionEvents
    {
        IServiceProvider _serviceProvider; //there is a default service provider that references the Visual Studio global environment.

        public CommunicationSolutionListener(IServiceProvider provider) //constructor with a service provider (this can also be seen as a user defined service provider that use the visual studio default service provider as an upper bound).
        {
            _serviceProvider = provider;
        }

        /// <summary>
        /// If the IVsSolution service is missing or the directory comes back null, SolutionDir
        /// keeps whatever value it already had, possibly from an earlier solution.
        /// </summary>
        private void initTargets()
        {
            string solutionDir;
            string options;
            string name;
            //use the default service provider of visual studio.
            IVsSolution solution = (_serviceProvider.GetService(typeof(IVsSolution))) as IVsSolution;
            if (solution != null)
            {
                solution.GetSolutionInfo(out solutionDir, out options, out name); //It's almost here that the singleton need to be initiated since there is no solution before a solution's opening.
                if (solutionDir != null)
                {
                    TargetSettingsCollection.SolutionDir = solutionDir; //initaite the solution directory in the asosciated singleton.
                }
            }
        }

        #region IVsSolutionEvents Members

        public int OnAfterCloseSolution(object pUnkReserved)
        {
            return VSConstants.S_OK;
        }

        public int OnAfterLoadProject(IVsHierarchy pStubHierarchy, IVsHierarchy pRealHierarchy)
        {
            return VSConstants.S_OK;
        }

        public int OnAfterOpenProject(IVsHierarchy pHierarchy, int fAdded)
        {
            return VSConstants.S_OK;
        }

        public int OnAfterOpenSolution(object pUnkReserved, int fNewSolution)
        {
            // Runs after opening because the solution directory is only known once a solution
            // exists.
            initTargets();
            return VSConstants.S_OK;
        }

        public int OnBeforeCloseProject(IVsHierarchy pHierarchy, int fRemoved)
        {
            return VSConstants.S_OK;
        }

        public int OnBeforeCloseSolution(object pUnkReserved)
        {
            return VSConstants.S_OK;
        }

        public int OnBeforeUnloadProject(IVsHierarchy pRealHierarchy, IVsHierarchy pStubHierarchy)
        {
            return VSConstants.S_OK;
        }

        /// <summary>
        /// pfCancel is left untouched, so closing proceeds.
        /// </summary>
        public int OnQueryCloseProject(IVsHierarchy pHierarchy, int fRemoving, ref int pfCancel)
        {
            return VSConstants.S_OK;
        }

        public int OnQueryCloseSolution(object pUnkReserved, ref int pfCancel)
        {
            return VSConstants.S_OK;
        }

        public int OnQueryUnloadProject(IVsHierarchy pRealHierarchy, ref int pfCancel)
        {
            return VSConstants.S_OK;
        }



        #endregion


    }
}
