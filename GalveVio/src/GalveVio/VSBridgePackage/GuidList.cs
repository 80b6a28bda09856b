/*
 * Collects the identifiers this package uses: string constants wherever attribute arguments need
 * compile-time values, and Guid fields parsed from some of them for code that needs the value
 * type.
 */
using System;

namespace GalveVio.VSBridgePackage
{
    public static class GuidList
    {
        public const string guidGlueProjectPackagePkgString = "3a195f67-c11b-40ca-b5f5-6c4952063243";
        public const string guidGlueProjectPackageCmdSetString = "eb51702b-4945-45da-9bee-c46c8bc9ca23";

        public const string guidGlueProjectFactoryGuid = "92EC555C-EAD6-45ec-A78F-253E553AFD4E";


        /// <summary>
        /// These are parsed once, when the class is first used; a malformed string constant would
        /// make that first use throw TypeInitializationException.
        /// </summary>
        public static readonly Guid guidGlueProjectPackagePkg = new Guid(guidGlueProjectPackagePkgString);
        public static readonly Guid guidGlueProjectPackageCmdSet = new Guid(guidGlueProjectPackageCmdSetString);

        public const string EngineClass = "70062BDD-C953-4d60-AF22-39E83BD2FD2F";
        public const string ProgramProviderClass = "102914BB-A06F-4BF8-A9CA-B93867D55E92";
        public const string Engine = "27C72795-9DDC-457D-A145-8E92C9FDE158";
        public const string PortSupplier = "217A0FA8-2304-4304-971F-EA18F157928F";
        public const string PortSupplierClass = "217A0FA8-2304-4304-971F-EA18F157928F";

        public const string VS_ProgramPublisher = "d04d550d-1ea8-4e37-830e-700fea447688";
             

        /// <summary>
        /// Engine as a Guid.
        /// </summary>
        public static readonly Guid guidDORRATECEngine = new Guid(Engine);

        /// <summary>
        /// A private field behind a getter-only property keeps callers from reassigning it, and
        /// since Guid is a value type each read hands out a copy.
        /// </summary>
        private static Guid _guidLanguageCpp = new Guid("3a12d0b7-c26c-11d0-b442-00a0244a1dd2");

        public static Guid guidLanguageCpp
        {
            get { return _guidLanguageCpp; }
        }
    }
}
