Namespace My.Resources

    ''' <summary>
    ''' The project's string resources (Resources.resx).
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Mirenia.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' True: use the runtime's own config file. False: Database looks for Mirenia.exe.config beside the exe.
        ''' </summary>
        Friend ReadOnly Property DefaultConfigUse() As String
            Get
                Return ResourceManager.GetString("DefaultConfigUse")
            End Get
        End Property

    End Module

End Namespace
