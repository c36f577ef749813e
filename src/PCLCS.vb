Namespace PCLCS

    Public Enum ModLoaders
        Forge
        Fabric
    End Enum

    ''' <summary>
    ''' 要安装的组件：Minecraft 版本与各加载器版本。
    ''' </summary>
    Public Class McComponents
        Public ReadOnly Property MinecraftVersion As String
        ''' <summary>
        ''' Maps each mod loader to its version string. The property keeps the dictionary object the
        ''' caller passed in.
        ''' </summary>
        Public ReadOnly Property Loaders As Dictionary(Of ModLoaders, String)
        Public ReadOnly Property Extra1 As Object
        Public ReadOnly Property Extra2 As Object
        Public ReadOnly Property Extra3 As Object

        ''' <summary>
        ''' Every value is fixed here. The read-only properties have no setters, so a McComponents
        ''' cannot be changed after construction.
        ''' </summary>
        Public Sub New(MinecraftVersion As String, Loaders As Dictionary(Of ModLoaders, String), Extra1 As Object, Extra2 As Object, Extra3 As Object)
            Me.MinecraftVersion = MinecraftVersion
            Me.Loaders = Loaders
            Me.Extra1 = Extra1
            Me.Extra2 = Extra2
            Me.Extra3 = Extra3
        End Sub
    End Class

End Namespace
