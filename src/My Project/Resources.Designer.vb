Namespace My.Resources

    ''' <summary>
    ''' The project's resources: the native SQLite library for 64- and 32-bit Windows, gzip-compressed.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Episodes2TVGuide.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property sqlite3_dll_x64() As Byte()
            Get
                Return CType(ResourceManager.GetObject("sqlite3_dll_x64"), Byte())
            End Get
        End Property

        Friend ReadOnly Property sqlite3_dll_x86() As Byte()
            Get
                Return CType(ResourceManager.GetObject("sqlite3_dll_x86"), Byte())
            End Get
        End Property
    End Module
End Namespace
