' Stand-in for the host platform's documents: document types, explorer folders, filed documents
' and the file repository, which keeps a copy of each stored file on disk.
Imports Jade.Data
Imports Jade.Data.Entities

Namespace ProspectDirector.Core.Files

    Public Class DocumentType : Inherits ElementWithCustomId(Of DocumentType, Integer)
        Public Property IsDefault As Boolean

        ''' <summary>The system's default document type.</summary>
        Public Shared Function LoadDefault() As DocumentType
            Return DataStore.All(Of DocumentType)().FirstOrDefault(Function(d) d.IsDefault)
        End Function
    End Class

    ''' <summary>A document filed in an entity's folder.</summary>
    Public Class File : Inherits PersistableBase(Of File, Integer)
        Public Property Name As String
        Public Property EntityId As Integer
        Public Property FolderId As Integer
        Public Property DocType As DocumentType
        Public Property Status As EntityStatus
        Public Property RepositoryPath As String

        Public Sub Rename(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class FileRepository
        ''' <summary>The folder that holds the stored copies.</summary>
        Public Shared Property Folder As String

        Public Shared Function Load() As FileRepository
            Return New FileRepository()
        End Function

        Public Function AddFile(name As String, entity As EntityBase, folder As Explorer.ExplorerFolder,
                                docType As DocumentType, sourcePath As String) As File
            Dim files = DataStore.All(Of File)()
            Dim file As New File With {
                .Id = If(files.Count = 0, 1, files.Max(Function(f) f.Id) + 1), .Name = name, .EntityId = entity.Id,
                .FolderId = folder.Id, .DocType = docType, .Status = EntityStatus.Display,
                .RepositoryPath = StoreCopy(sourcePath)}
            file.Insert()
            Return file
        End Function

        Public Shared Sub ReplaceFile(sourcePath As String, file As File)
            file.RepositoryPath = StoreCopy(sourcePath)
        End Sub

        ''' <summary>Copies a file into the repository under a new name that keeps its extension.</summary>
        Public Shared Function StoreCopy(sourcePath As String) As String
            If String.IsNullOrWhiteSpace(Folder) Then Throw New InvalidOperationException("No repository folder is set.")
            Directory.CreateDirectory(Folder)
            Dim target = Path.Combine(Folder, Guid.NewGuid().ToString() & Path.GetExtension(sourcePath))
            IO.File.Copy(sourcePath, target)
            Return target
        End Function
    End Class

End Namespace

Namespace ProspectDirector.Core.Explorer

    ''' <summary>The kind of an explorer folder.</summary>
    Public Class FolderForm
    End Class

    ''' <summary>A folder that holds documents.</summary>
    Public Class FileFolderForm : Inherits FolderForm
    End Class

    Public Class ExplorerFolder : Inherits PersistableBase(Of ExplorerFolder, Integer)
        Public Property Name As String
        Public Property EntityType As String
        Public Property Form As FolderForm

        ''' <summary>The folder of an entity type (by custom id) with that name, ignoring case.</summary>
        Public Overloads Shared Function Load(entityType As String, name As String) As ExplorerFolder
            Return DataStore.All(Of ExplorerFolder)().FirstOrDefault(
                Function(f) String.Equals(f.EntityType, entityType, StringComparison.OrdinalIgnoreCase) AndAlso
                            String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
