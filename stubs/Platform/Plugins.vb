' Stand-in for the host platform's plug-in records, plug-in files (mappings, templates, overrides),
' the files a plug-in stores for an entity, and the host's licence.
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports Jade.Data
Imports ProspectDirector.Core.Files
Imports ProspectDirector.Core.Security

Namespace ProspectDirector.Core.Plugins

    ''' <summary>The host's record of an installed plug-in.</summary>
    Public Class Plugin
        Public Property Name As String
        Public Property PluginID As Guid?
        Public Property Enabled As Boolean
        Public Property WorkDirectory As String

        Public Shared Function Load(name As String) As Plugin
            Return DataStore.All(Of Plugin)().FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>A file kept for a plug-in, of a file type ("translation", "template",
    ''' "overrides") and a subtype, with its content and its metadata document.</summary>
    Public Class PluginFile
        Private Content As Byte() = {}
        Private Metadata As XDocument

        Public Property Id As Guid = Guid.NewGuid()
        Public Property PluginId As Guid
        Public Property FileName As String
        Public Property FileType As String
        Public Property SubType As String
        Public Property CreatedBy As String
        Public Property CreatedDate As Date?

        Public Sub New(pluginId As Guid, fileName As String, fileType As String, subType As String)
            Me.PluginId = pluginId
            Me.FileName = fileName
            Me.FileType = fileType
            Me.SubType = subType
        End Sub

        ''' <summary>The plug-in's files of a type, and of a subtype when one is given (ignoring case).</summary>
        Public Shared Function List(pluginId As Guid, fileType As String, Optional subType As String = Nothing) As List(Of PluginFile)
            Return DataStore.All(Of PluginFile)().Where(
                Function(f) f.PluginId = pluginId AndAlso String.Equals(f.FileType, fileType, StringComparison.OrdinalIgnoreCase) AndAlso
                            (subType Is Nothing OrElse String.Equals(f.SubType, subType, StringComparison.OrdinalIgnoreCase))).ToList()
        End Function

        Public Shared Function Load(id As Guid) As PluginFile
            Return DataStore.All(Of PluginFile)().FirstOrDefault(Function(f) f.Id = id)
        End Function

        Public Shared Function Load(pluginId As Guid, fileType As String, Optional subType As String = Nothing) As PluginFile
            Return List(pluginId, fileType, subType).FirstOrDefault()
        End Function

        ''' <summary>The files of a type with the given ids; no ids gives every file of the type.</summary>
        Public Shared Function LoadFiles(pluginId As Guid, fileType As String, ids As ISet(Of Guid)) As List(Of PluginFile)
            Return List(pluginId, fileType).Where(Function(f) ids.Count = 0 OrElse ids.Contains(f.Id)).ToList()
        End Function

        Public Shared Sub DeleteFiles(pluginId As Guid, fileType As String)
            For Each file In List(pluginId, fileType)
                DataStore.Remove(file)
            Next
        End Sub

        ''' <summary>Stores a new file, recording who made it and when.</summary>
        Public Sub Persist()
            If DataStore.All(Of PluginFile)().Contains(Me) Then Return
            CreatedBy = If(CreatedBy, User.GetCurrentUser()?.Name)
            CreatedDate = If(CreatedDate, Date.Now)
            DataStore.Add(Me)
        End Sub

        Public Function GetContent() As Byte()
            Return Content
        End Function

        Public Sub SetContent(bytes As Byte())
            Content = bytes
        End Sub

        Public Function GetStringContent() As String
            Using reader As New StreamReader(New MemoryStream(Content), Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Function

        Public Sub SetStringContent(text As String)
            Content = New UTF8Encoding(False).GetBytes(If(text, String.Empty))
        End Sub

        ''' <summary>The content as XML; Nothing when it is blank or not XML.</summary>
        Public Function GetDocument() As XDocument
            Dim text = GetStringContent()
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Try
                Return XDocument.Parse(text, LoadOptions.SetLineInfo)
            Catch ex As XmlException
                Return Nothing
            End Try
        End Function

        Public Function GetMetadataXML() As XDocument
            Return Metadata
        End Function

        Public Sub SetMetadataXML(root As XElement)
            Metadata = New XDocument(root)
        End Sub
    End Class

    ''' <summary>A file that a plug-in keeps for an entity and a file type; its copy is kept in the
    ''' file repository.</summary>
    Public Class EntityFile
        Private Metadata As XDocument

        Public Property EntityId As Integer
        Public Property PluginId As Guid
        Public Property FileType As String
        Public Property FileName As String
        Public Property RepositoryPath As String

        Public Shared Function Load(entityId As Integer, fileType As String, pluginId As Guid) As EntityFile
            Return DataStore.All(Of EntityFile)().FirstOrDefault(
                Function(f) f.EntityId = entityId AndAlso f.PluginId = pluginId AndAlso
                            String.Equals(f.FileType, fileType, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Shared Function Create(sourcePath As String, fileName As String, fileType As String,
                                      entityId As Integer, pluginId As Guid) As EntityFile
            Dim file As New EntityFile With {.EntityId = entityId, .PluginId = pluginId}
            file.Replace(sourcePath, fileName, fileType)
            DataStore.Add(file)
            Return file
        End Function

        Public Sub Replace(sourcePath As String, fileName As String, fileType As String)
            Me.FileName = fileName
            Me.FileType = fileType
            RepositoryPath = FileRepository.StoreCopy(sourcePath)
        End Sub

        Public Function GetMetadataXML() As XDocument
            Return Metadata
        End Function

        Public Sub SetMetadataXML(doc As XDocument)
            Metadata = doc
        End Sub
    End Class

End Namespace

Namespace ProspectDirector.Core.Licensing

    ''' <summary>Stand-in for the host's licence. It grants nothing: no feature is unlimited and
    ''' every limit is 0.</summary>
    Public NotInheritable Class HostLicense
        Public Shared Function IsUnlimited(feature As String) As Boolean
            Return False
        End Function

        Public Shared Function GetLimit(feature As String) As Integer
            Return 0
        End Function
    End Class

End Namespace
