''' <summary>
''' Asks for a workbook file to be read into an entity's extensions and stored for its file type.
''' FolderID (an id or a folder name) and DocumentTypeID also file it as a document; ScriptID runs a
''' rule set afterwards.
''' </summary>
Public Class ImportRequest
  Public Property EntityID As Integer
  Public Property FilePath As String
  Public Property FileName As String
  Public Property FileType As String
  Public Property FolderID As String
  Public Property DocumentTypeID As String
  Public Property ScriptID As Integer?
End Class

''' <summary>Asks for an entity's data to be written into the template of a file type.</summary>
Public Class ExportRequest
  Public Property EntityID As Integer
  Public Property FileType As String
End Class

''' <summary>Names the workbook stored for an entity and a file type.</summary>
Public Class WorkbookRequest
  Public Property EntityID As Integer
  Public Property FileType As String
End Class

Public Class WorkbookDTO
  Public Property FileName As String
  Public Property FilePath As String
End Class

Public Class TemplateDTO
  Public Property FileName As String
  Public Property FilePath As String
End Class
