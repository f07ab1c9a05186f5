Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The project's resources: TimeZones (lines of "ID,minutes") and EXPORTMETADATA_SQLITE (the
    ''' create statements of the metadata export file).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("WhosOnDotNetLibrary.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property EXPORTMETADATA_SQLITE() As String
            Get
                Return ResourceManager.GetString("EXPORTMETADATA_SQLITE")
            End Get
        End Property

        Friend ReadOnly Property TimeZones() As String
            Get
                Return ResourceManager.GetString("TimeZones")
            End Get
        End Property

    End Module

End Namespace
