' Stand-in of the host framework: its type library, the interfaces the business objects implement
' and call, written from their callers in src/.

Namespace SAFTypeLibNET

    ''' <summary>
    ''' A business object or the host's generic record object behind it.
    ''' </summary>
    Public Interface ISAFObject
        ReadOnly Property IsValid As Boolean
        Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
        ReadOnly Property SAFType As String
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        ReadOnly Property Count As Integer
        Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean
        Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean
        Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean
        ReadOnly Property LinkProperty As ISAFProperty
        Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object
        ReadOnly Property Fields As ISAFFields
        Property Field(ByVal pIndex As String) As Object
        Property Order As String
        Property Filter As String
        Property Query As String
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        Property Bookmark As Object
        Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object
        Property Tag As Object
        Property SAFConnect As ISAFConnect
        Property Parent As ISAFObject
    End Interface

    Public Interface ISAFFields
        Sub Clear()
        Function newField() As ISAFField
        Sub Add(ByVal field As ISAFField)
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Size As Integer
        Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Object
        Property IndexType As IndexTypeEnum
        Property DefaultValue As Object
        Property LinkObject As String
        Property LinkAttributes As LinkAttributeEnum
        Property LinkQuery As String
        ReadOnly Property LinkProperty As ISAFProperty
    End Interface

    Public Interface ISAFProperty
        Property Name As String
        Property Value As Object
    End Interface

    Public Interface ISAFCallback
        Sub Notify(ByVal id As Integer, ByVal notify As enuSAFNotifies, ByVal text As String, ByVal value As Object)
    End Interface

    ''' <summary>
    ''' The connection the host hands to each business object.
    ''' </summary>
    Public Interface ISAFConnect
        Function GetISAFObjectImpl() As ISAFObject
        ReadOnly Property Parent As ISAFApplication
        ReadOnly Property UserID As Integer
        Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object
        Function ExecuteSQL(ByVal sql As String, Optional ByVal options As SQLExecuteEnum = 0) As Object
        Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing) As Object
        Function GetAudit(Optional ByVal userID As Integer = 0, Optional ByVal group As String = "", Optional ByVal objectName As String = "", Optional ByVal recordID As Integer = 0, Optional ByVal level As Integer = 0) As Integer
        Function GetUserOption(Optional ByVal userID As Integer = 0, Optional ByVal objectName As String = "", Optional ByVal optionName As String = "", Optional ByVal defaultValue As Object = Nothing, Optional ByVal refresh As Boolean = False) As Object
        Sub WriteLog(ByVal action As LogActionEnum, ByVal objectName As String, ByVal recordID As Integer, ByVal text As String, ByVal code As String, Optional ByVal level As Integer = 0)
    End Interface

    ''' <summary>
    ''' The application object behind ISAFConnect.Parent.
    ''' </summary>
    Public Interface ISAFApplication
        Function Translate(ByVal key As String, Optional ByVal language As SAFLanguageEnum = SAFLanguageEnum.saLanguageCurrent, Optional ByVal altLanguage As SAFLanguageEnum = SAFLanguageEnum.saLanguageDefault) As String
        Function InitObject(ByVal source As String, Optional ByVal fields As String = "", Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal recordSetType As SAFRecordSetType = 0) As ISAFObject
        Function newISAFParams() As SAFParamsTypeLib.ISAFParams
    End Interface

End Namespace

Namespace SAFParamsTypeLib

    ''' <summary>
    ''' A tree of named values; ServFunctions' ParamsValue, ParamsObject and ParamsCount read it.
    ''' </summary>
    Public Interface ISAFParams
        Function Exists(ByVal key As String) As Boolean
    End Interface

End Namespace
