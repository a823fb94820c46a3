'------------------------------------------------------------------------------
' The plug-in's strings, read from Resources.resx. One property per string.
'------------------------------------------------------------------------------

Namespace My.Resources

    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Impex.Server.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property ANCESTOR_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("ANCESTOR_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DOC_TYPE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("DOC_TYPE_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENTITY_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("ENTITY_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EXPORT_CELL_FORMULA() As String
            Get
                Return ResourceManager.GetString("EXPORT_CELL_FORMULA", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EXPORT_DENIED() As String
            Get
                Return ResourceManager.GetString("EXPORT_DENIED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EXPORT_LOAD_TEMPLATE() As String
            Get
                Return ResourceManager.GetString("EXPORT_LOAD_TEMPLATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EXPORT_NO_TEMPLATE() As String
            Get
                Return ResourceManager.GetString("EXPORT_NO_TEMPLATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EXPORT_WORKSHEET() As String
            Get
                Return ResourceManager.GetString("EXPORT_WORKSHEET", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EXTENSION_COLUMN_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("EXTENSION_COLUMN_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EXTENSION_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("EXTENSION_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FOLDER_NOT_FILE_FOLDER() As String
            Get
                Return ResourceManager.GetString("FOLDER_NOT_FILE_FOLDER", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FOLDER_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("FOLDER_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_DENIED() As String
            Get
                Return ResourceManager.GetString("IMPORT_DENIED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_ENT_NAME_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("IMPORT_ENT_NAME_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_ENT_NAME_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("IMPORT_ENT_NAME_NOT_UNIQUE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_ENT_TYPE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("IMPORT_ENT_TYPE_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_INVALID_BOOL() As String
            Get
                Return ResourceManager.GetString("IMPORT_INVALID_BOOL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_INVALID_DATE() As String
            Get
                Return ResourceManager.GetString("IMPORT_INVALID_DATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_INVALID_DECIMAL() As String
            Get
                Return ResourceManager.GetString("IMPORT_INVALID_DECIMAL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_INVALID_INT32() As String
            Get
                Return ResourceManager.GetString("IMPORT_INVALID_INT32", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_INVALID_INT64() As String
            Get
                Return ResourceManager.GetString("IMPORT_INVALID_INT64", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_ITEM_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("IMPORT_ITEM_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_LOAD_WORKBOOK() As String
            Get
                Return ResourceManager.GetString("IMPORT_LOAD_WORKBOOK", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_MISMATCH() As String
            Get
                Return ResourceManager.GetString("IMPORT_MISMATCH", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_MISMATCH_NULL1() As String
            Get
                Return ResourceManager.GetString("IMPORT_MISMATCH_NULL1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_MISMATCH_NULL2() As String
            Get
                Return ResourceManager.GetString("IMPORT_MISMATCH_NULL2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_USER_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("IMPORT_USER_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_USER_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("IMPORT_USER_NOT_UNIQUE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMPORT_WORKSHEET() As String
            Get
                Return ResourceManager.GetString("IMPORT_WORKSHEET", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LIST_ITEM_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("LIST_ITEM_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MAPPING_DUPLICATE_VERSION() As String
            Get
                Return ResourceManager.GetString("MAPPING_DUPLICATE_VERSION", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MAPPING_INVALID_FILE() As String
            Get
                Return ResourceManager.GetString("MAPPING_INVALID_FILE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MAPPING_INVALID_FORMAT() As String
            Get
                Return ResourceManager.GetString("MAPPING_INVALID_FORMAT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MAPPING_LICENSE_RESTRICTION() As String
            Get
                Return ResourceManager.GetString("MAPPING_LICENSE_RESTRICTION", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MAPPING_NO_FILES_FOUND() As String
            Get
                Return ResourceManager.GetString("MAPPING_NO_FILES_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MAPPING_UNPACKING() As String
            Get
                Return ResourceManager.GetString("MAPPING_UNPACKING", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MAPPING_UNPACKING_FILE() As String
            Get
                Return ResourceManager.GetString("MAPPING_UNPACKING_FILE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MAPPING_VALIDATING_FILE() As String
            Get
                Return ResourceManager.GetString("MAPPING_VALIDATING_FILE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OVERRIDES_INVALID_FORMAT() As String
            Get
                Return ResourceManager.GetString("OVERRIDES_INVALID_FORMAT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SELECTOR_NO_MAPPING_FILES() As String
            Get
                Return ResourceManager.GetString("SELECTOR_NO_MAPPING_FILES", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SELECTOR_NO_MAPPING_TYPE() As String
            Get
                Return ResourceManager.GetString("SELECTOR_NO_MAPPING_TYPE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SELECTOR_NO_MATCH() As String
            Get
                Return ResourceManager.GetString("SELECTOR_NO_MATCH", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TASK_ERROR() As String
            Get
                Return ResourceManager.GetString("TASK_ERROR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TASK_WARNING() As String
            Get
                Return ResourceManager.GetString("TASK_WARNING", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TEMPLATE_DUPLICATE_TYPE() As String
            Get
                Return ResourceManager.GetString("TEMPLATE_DUPLICATE_TYPE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TEMPLATE_FILE_TOO_BIG() As String
            Get
                Return ResourceManager.GetString("TEMPLATE_FILE_TOO_BIG", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TEMPLATE_LICENSE_RESTRICTION() As String
            Get
                Return ResourceManager.GetString("TEMPLATE_LICENSE_RESTRICTION", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TEMPLATE_NO_FILES_FOUND() As String
            Get
                Return ResourceManager.GetString("TEMPLATE_NO_FILES_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TEMPLATE_UNPACKING() As String
            Get
                Return ResourceManager.GetString("TEMPLATE_UNPACKING", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TEMPLATE_UNPACKING_FILE() As String
            Get
                Return ResourceManager.GetString("TEMPLATE_UNPACKING_FILE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORKBOOK_INVALID_EXTENSION() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_INVALID_EXTENSION", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORKBOOK_LOAD_ENTITY() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_LOAD_ENTITY", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORKBOOK_LOAD_FAILED() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_LOAD_FAILED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORKBOOK_LOAD_MAPPING() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_LOAD_MAPPING", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORKBOOK_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORKSHEET_CELL_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("WORKSHEET_CELL_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORKSHEET_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("WORKSHEET_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WORKSHEET_RANGE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("WORKSHEET_RANGE_NOT_FOUND", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
