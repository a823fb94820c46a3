Namespace Manage

  ''' <summary>The ids of the files to export; none means every file of the kind.</summary>
  Public Class ExportRequest
    Public Property FileIDs As ISet(Of Guid) = New HashSet(Of Guid)
  End Class

  ''' <summary>An exported file: the name to give it and the path of its copy.</summary>
  Public Class ExportResponse
    Public Property FileName As String
    Public Property FilePath As String
  End Class

  ''' <summary>A zip archive to import.</summary>
  Public Class PackageDTO
    Public Property FilePath As String
  End Class

  Public Class MappingDTO
    Public Property ID As Guid
    Public Property Name As String
    Public Property Type As String
    Public Property Version As String
    Public Property CreatedBy As String
    Public Property CreatedDate As String
  End Class

  Public Class MappingCollection : Inherits List(Of MappingDTO)
    Public Sub New()
    End Sub

    Public Sub New(items As IEnumerable(Of MappingDTO))
      MyBase.New(items)
    End Sub
  End Class

  Public Class TemplateDTO
    Public Property ID As Guid
    Public Property Name As String
    Public Property Type As String
    Public Property Version As String
    Public Property CreatedBy As String
    Public Property CreatedDate As String
  End Class

  Public Class TemplateCollection : Inherits List(Of TemplateDTO)
    Public Sub New()
    End Sub

    Public Sub New(items As IEnumerable(Of TemplateDTO))
      MyBase.New(items)
    End Sub
  End Class

  Public Class OverridesDTO
    Public Property Content As String
  End Class

End Namespace
