' Stand-in for the PCLCS library's mod loader flags, which no package registry serves.
Namespace PCLCS

    <Flags>
    Public Enum ModLoaders
        None = 0
        Forge = 1
        NeoForge = 2
        Fabric = 4
        Quilt = 8
        LiteLoader = 16
    End Enum

End Namespace
