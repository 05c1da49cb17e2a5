Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the project's resources (My Project\Resources.resx).
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("StaTrAff.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' The text of folders_name.txt: one row per line (CR LF), cells split at ";", column 2
        ''' English and column 3 French.
        ''' </summary>
        Friend ReadOnly Property folders_name() As String
            Get
                Return ResourceManager.GetString("folders_name", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
