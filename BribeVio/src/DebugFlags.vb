''' <summary>
''' Named bit values for variable attributes, combined with Or and tested with And on UInt64 fields;
''' AddChild in ContainerProperty sets IsExpandable this way. Each single flag is one power of two,
''' and no flag uses the value 8. The masks are unions of neighbouring flags: ExtendedFlagsMask is
''' IsEvent through IsInherited, StorageMask is HasValueOverride through IsStruct, LargeFlagsMask is
''' IsGeneric through IsSealed, and HighestFlagBit is IsLocalVariable through IsDeprecated combined,
''' not one bit. AllFlags covers only the low 32 bits, so it excludes IsGeneric and every flag above
''' it.
''' </summary>
Public Module DebugFlags
    Public ReadOnly NoFlags As UInt64 = 0UL
    Public ReadOnly AllFlags As UInt64 = 4294967295UL
    Public ReadOnly IsExpandable As UInt64 = 1UL
    Public ReadOnly IsPrivate As UInt64 = 2UL
    Public ReadOnly IsProtected As UInt64 = 4UL
    Public ReadOnly IsReadOnly As UInt64 = 16UL
    Public ReadOnly IsVirtual As UInt64 = 32UL
    Public ReadOnly IsStatic As UInt64 = 64UL
    Public ReadOnly IsFinal As UInt64 = 128UL
    Public ReadOnly IsConstant As UInt64 = 256UL
    Public ReadOnly IsPointer As UInt64 = 512UL
    Public ReadOnly IsArray As UInt64 = 1024UL
    Public ReadOnly IsReference As UInt64 = 2048UL
    Public ReadOnly IsEnum As UInt64 = 4096UL
    Public ReadOnly IsBitField As UInt64 = 8192UL
    Public ReadOnly IsTypeName As UInt64 = 16384UL
    Public ReadOnly IsMethod As UInt64 = 32768UL
    Public ReadOnly IsEvent As UInt64 = 65536UL
    Public ReadOnly IsProperty As UInt64 = 131072UL
    Public ReadOnly IsField As UInt64 = 262144UL
    Public ReadOnly IsNested As UInt64 = 524288UL
    Public ReadOnly IsInherited As UInt64 = 1048576UL
    Public ReadOnly ExtendedFlagsMask As UInt64 = 2031616UL
    Public ReadOnly HasValueOverride As UInt64 = 16777216UL
    Public ReadOnly IsInterface As UInt64 = 33554432UL
    Public ReadOnly IsDelegate As UInt64 = 67108864UL
    Public ReadOnly IsStruct As UInt64 = 134217728UL
    Public ReadOnly StorageMask As UInt64 = 251658240UL
    Public ReadOnly IsGeneric As UInt64 = 4294967296UL
    Public ReadOnly IsNullable As UInt64 = 8589934592UL
    Public ReadOnly IsAsync As UInt64 = 17179869184UL
    Public ReadOnly IsExtern As UInt64 = 34359738368UL
    Public ReadOnly IsSealed As UInt64 = 68719476736UL
    Public ReadOnly LargeFlagsMask As UInt64 = 133143986176UL
    Public ReadOnly IsLocalVariable As UInt64 = 1099511627776UL
    Public ReadOnly IsParameter As UInt64 = 2199023255552UL
    Public ReadOnly IsReturnValue As UInt64 = 4398046511104UL
    Public ReadOnly IsAttribute As UInt64 = 8796093022208UL
    Public ReadOnly IsDocumentation As UInt64 = 17592186044416UL
    Public ReadOnly IsSerializable As UInt64 = 35184372088832UL
    Public ReadOnly IsObsolete As UInt64 = 70368744177664UL
    Public ReadOnly IsDeprecated As UInt64 = 140737488355328UL
    Public ReadOnly HighestFlagBit As UInt64 = 280375465082880UL
End Module
