' Stand-in for the host platform's database: loads the in-memory store from one XML data file.
'
' Format (every element optional and repeatable unless said; paths are relative to the file):
' <platform repository="files">               folder of stored copies; default: <work directory>/Repository
'   <plugin name="Impex" id="GUID" enabled="true" work-directory="work"/>   the plug-in's record
'   <user id="1" name="ann" display-name="Ann Lee" admin="true" signed-in="true"/>
'   <document-type id="1" custom-id="Sheet" name="Spreadsheet" default="true"/>
'   <entity-type id="1" custom-id="Project" name="Project" document-type="Sheet"/>
'   <entity id="2" type="Project" name="Apollo" parent="1">
'     <grant user="ann" permissions="View, Write"/>
'   </entity>
'   <selection-list id="1" custom-id="Colours" data-type="String">      String, Int32, Int64, Decimal, Date
'     <item id="1" custom-id="R" label="Red" value="red"/>
'   </selection-list>
'   <extension id="1" custom-id="Budget" list="false">
'     <column id="1" custom-id="Total" name="Total" class="DecimalColumn"/>   the class names the kind;
'     <column id="2" custom-id="Colour" name="Colour" class="SingleSelectListColumn" list="Colours"/>
'   </extension>                              BooleanColumn, DateTimeColumn, DecimalColumn, Int32Column,
'                                             Int64Column, StringColumn, SingleSelectListColumn,
'                                             MultiSelectListColumn (these two name a list),
'                                             EntityColumn, UserColumn
'   <folder id="1" entity-type="Project" name="Documents" file-folder="true"/>
'   <mapping path="mappings/budget.xml" created-by="ann" created="2026-01-31"/>    metadata: its workbook element
'   <template path="templates/budget.xlsx" type="Budget" version="1" created-by="ann" created="2026-01-31"/>
'   <overrides path="overrides.xml"/>
'   <rule-set id="1" name="Check" event="Import">   actions, in order:
'     <error>text</error> <alert>text</alert> <prompt rollback="true">text</prompt>
'     <redirect>url</redirect> <value name="key">text</value> <rename>new entity name</rename>
'   </rule-set>
' </platform>
Imports System.Globalization
Imports System.Xml.Linq
Imports Jade.Data
Imports ProspectDirector.Core.Explorer
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Files
Imports ProspectDirector.Core.Plugins
Imports ProspectDirector.Core.Rules
Imports ProspectDirector.Core.Security

Namespace ProspectDirector.Core

    Public NotInheritable Class PlatformData

        ''' <summary>Replaces the store's content with the data file's.</summary>
        Public Shared Sub Load(dataFile As String)
            Dim root = XDocument.Load(dataFile).Root
            Dim baseDir = Path.GetDirectoryName(Path.GetFullPath(dataFile))
            Dim resolve = Function(p As String) If(String.IsNullOrWhiteSpace(p), Nothing, Path.GetFullPath(Path.Combine(baseDir, p)))
            DataStore.Clear()
            User.SignedInId = Nothing

            Dim plugin As Plugin = Nothing
            For Each e In root.Elements("plugin")
                plugin = New Plugin With {.Name = e.@name, .PluginID = Guid.Parse(e.@id),
                    .Enabled = Flag(e.@enabled), .WorkDirectory = resolve(e.@<work-directory>)}
                DataStore.Add(plugin)
            Next
            FileRepository.Folder = If(resolve(root.@repository),
                If(plugin?.WorkDirectory Is Nothing, Nothing, Path.Combine(plugin.WorkDirectory, "Repository")))

            For Each e In root.Elements("user")
                Dim user As New User With {.Id = Int(e.@id), .Name = e.@name, .DisplayName = If(e.@<display-name>, e.@name), .SysAdmin = Flag(e.@admin)}
                user.Insert()
                If Flag(e.@<signed-in>) Then User.SignedInId = user.Id
            Next
            For Each e In root.Elements("document-type")
                Call New DocumentType With {.Id = Int(e.@id), .CustomId = e.@<custom-id>, .Name = e.@name, .IsDefault = Flag(e.@default)}.Insert()
            Next
            For Each e In root.Elements("entity-type")
                Call New EntityType With {.Id = Int(e.@id), .CustomId = e.@<custom-id>, .Name = e.@name,
                    .DefaultDocType = DocumentType.Load(If(e.@<document-type>, ""))}.Insert()
            Next
            For Each e In root.Elements("entity")
                Dim entity As New EntityBase With {.Id = Int(e.@id), .Name = e.@name, .Type = EntityType.Load(e.@type),
                    .ParentId = If(e.@parent Is Nothing, CType(Nothing, Integer?), Int(e.@parent))}
                For Each g In e.Elements("grant")
                    entity.ACL.Grant(DataStore.All(Of User)().First(Function(u) u.Name = g.@user), [Enum].Parse(Of CheckedPermissions)(g.@permissions, True))
                Next
                entity.Insert()
            Next
            Dim lists As New Dictionary(Of String, SelectionList)(StringComparer.OrdinalIgnoreCase)
            For Each e In root.Elements("selection-list")
                Dim list As New SelectionList With {.Id = Int(e.@id), .CustomId = e.@<custom-id>,
                    .DataType = [Enum].Parse(Of SelectionListDataType)(If(e.@<data-type>, "String"), True)}
                For Each i In e.Elements("item")
                    Dim item As New SelectionListItem With {.Id = Int(i.@id), .CustomId = i.@<custom-id>, .Label = i.@label, .Value = i.@value, .SelectionList = list}
                    list.Items.Add(item)
                    item.Insert()
                Next
                lists(list.CustomId) = list
            Next
            For Each e In root.Elements("extension")
                Dim ext As New Extension With {.Id = Int(e.@id), .CustomId = e.@<custom-id>, .Name = If(e.@name, e.@<custom-id>), .IsList = Flag(e.@list)}
                For Each c In e.Elements("column")
                    Dim col As ExtensionColumn
                    Select Case c.@class
                        Case "SingleSelectListColumn" : col = New SingleSelectListColumn With {.SelectionList = lists(c.@list)}
                        Case "MultiSelectListColumn" : col = New MultiSelectListColumn With {.SelectionList = lists(c.@list)}
                        Case Else : col = New ExtensionColumn()
                    End Select
                    col.Id = Int(c.@id)
                    col.CustomId = c.@<custom-id>
                    col.Name = If(c.@name, c.@<custom-id>)
                    col.ColumnClass = c.@class
                    ext.Columns.Add(col)
                Next
                ext.Insert()
            Next
            For Each e In root.Elements("folder")
                Call New ExplorerFolder With {.Id = Int(e.@id), .Name = e.@name, .EntityType = e.@<entity-type>,
                    .Form = If(Flag(e.@<file-folder>), New FileFolderForm(), New FolderForm())}.Insert()
            Next
            For Each e In root.Elements("mapping")
                Dim file = PluginFileOf(plugin, e, resolve(e.@path), "translation")
                Dim workbook = file.GetDocument().Root.Element("workbook")
                file.SubType = workbook.@type
                file.SetMetadataXML(workbook)
                DataStore.Add(file)
            Next
            For Each e In root.Elements("template")
                Dim file = PluginFileOf(plugin, e, resolve(e.@path), "template")
                file.SubType = e.@type
                file.SetMetadataXML(<metadata type=<%= e.@type %> version=<%= e.@version %>/>)
                DataStore.Add(file)
            Next
            For Each e In root.Elements("overrides")
                DataStore.Add(PluginFileOf(plugin, e, resolve(e.@path), "overrides"))
            Next
            For Each e In root.Elements("rule-set")
                Dim rules As New RuleSet With {.Id = Int(e.@id), .ScriptName = e.@name, .EventName = e.@event}
                rules.Actions.AddRange(e.Elements())
                DataStore.Add(rules)
            Next
        End Sub

        Private Shared Function PluginFileOf(plugin As Plugin, e As XElement, filePath As String, fileType As String) As PluginFile
            Dim file As New PluginFile(plugin.PluginID.Value, Path.GetFileName(filePath), fileType, Nothing) With {
                .CreatedBy = e.@<created-by>,
                .CreatedDate = If(e.@created Is Nothing, IO.File.GetLastWriteTime(filePath), Date.Parse(e.@created, CultureInfo.InvariantCulture))}
            file.SetContent(IO.File.ReadAllBytes(filePath))
            Return file
        End Function

        Private Shared Function Int(value As String) As Integer
            Return Integer.Parse(value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Flag(value As String) As Boolean
            Return value IsNot Nothing AndAlso Boolean.Parse(value)
        End Function

    End Class

End Namespace
