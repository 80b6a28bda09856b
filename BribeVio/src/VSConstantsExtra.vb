' Extra named result codes, held as UInt64 read-only fields. They cover value setting, parent,
' derived-most, reference and extended-info lookups, and deleted breakpoints.
Imports Microsoft.VisualStudio.Debugger.Interop

Public Module VSConstantsExtra
    Public ReadOnly E_SETVALUE_VALUE_CANNOT_BE_SET As UInt64 = &H80040521UL
    Public ReadOnly E_SETVALUE_VALUE_IS_READONLY As UInt64 = &H80040522UL
    Public ReadOnly E_SETVALUEASREFERENCE_NOTSUPPORTED As UInt64 = &H80040523UL

    Public ReadOnly S_GETPARENT_NO_PARENT As UInt64 = &H40531UL
    Public ReadOnly S_GETDERIVEDMOST_NO_DERIVED_MOST As UInt64 = &H40541UL

    Public ReadOnly E_GETREFERENCE_NO_REFERENCE As UInt64 = &H80040581UL

    Public ReadOnly S_GETEXTENDEDINFO_NO_EXTENDEDINFO As UInt64 = &H40591UL

    Public ReadOnly E_BP_DELETED As UInt64 = &H80040060UL
End Module
