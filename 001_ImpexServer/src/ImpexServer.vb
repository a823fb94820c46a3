Imports System.IO
Imports Impex.Services
Imports Impex.Services.Manage
Imports Jade.Services
Imports ProspectDirector.Core.Plugins

''' <summary>
''' The plug-in's record on the host and its work directory.
''' </summary>
Friend Module ImpexServer

    ''' <summary>The name of the plug-in's record on the host.</summary>
    Friend Const PLUGIN_NAME As String = "Impex"

    ''' <summary>Subfolders of the work directory.</summary>
    Friend Enum WorkFolders
        Export
    End Enum

    ''' <summary>
    ''' The host's record of this plug-in. Both contracts number PluginNotFound and
    ''' PluginNotEnabled alike. With enabled = True a disabled plug-in is refused.
    ''' </summary>
    Friend Function GetPlugin(ByVal enabled As Boolean) As Plugin
        Dim plugin = ProspectDirector.Core.Plugins.Plugin.Load(PLUGIN_NAME)
        If plugin Is Nothing Then
            Throw New ServiceException(IWorkbookService.Error.PluginNotFound, "The plug-in is not installed.")
        End If
        If enabled AndAlso Not plugin.Enabled Then
            Throw New ServiceException(IWorkbookService.Error.PluginNotEnabled, "The plug-in is not enabled.")
        End If
        Return plugin
    End Function

    ''' <summary>
    ''' The work directory configured for the plug-in. When it is unset or missing, the caller's
    ''' error code is thrown.
    ''' </summary>
    Friend Function GetWorkDirectory(ByVal errorCode As Integer) As String
        Dim dir = GetPlugin(False).WorkDirectory
        If String.IsNullOrWhiteSpace(dir) OrElse Not Directory.Exists(dir) Then
            Throw New ServiceException(errorCode, "The work directory is not set or does not exist.")
        End If
        Return dir
    End Function

    Friend Function GetWorkDirectory(ByVal folder As WorkFolders) As String
        Return Path.Combine(GetWorkDirectory(IManageService.Error.InvalidWorkDirectory), folder.ToString())
    End Function

End Module
