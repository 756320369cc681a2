' Defines a COM-exposed business object for price list relation records, which tie an article, a
' unit and a price list to prices and a date range. Setting SAFConnect creates the inner
' ISAFObject from the connection, points that object's Parent back at this wrapper, and fills its
' field list and base query through InitFields. Most other ISAFObject members simply forward to
' that inner object, so SAFConnect must be set before anything else is used. Until then mData is
' Nothing. Field adds writes through dotted names into linked objects, IsValid keeps the engine's
' error text, and Attributes answers a few keys itself before deferring to the engine.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM-visible price list relation record. It defines its fields and links, then forwards data
''' operations to its inner engine object.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("GRPriceListRel_NET.GRPriceListRel")> _
<ComVisible(True)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class GRPriceListRel
    
    Implements ISAFObject

    ''' <summary>
    ''' This is set through the SAFConnect property. It must be set before Execute or the Attributes
    ''' index list, since both build params through it.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect

    ''' <summary>
    ''' Inner engine object that holds the fields, rows and query. It is created only on the first
    ''' SAFConnect assignment and is never replaced, so a later SAFConnect change does not reach its
    ''' own SAFConnect.
    ''' </summary>
    Dim mData As ISAFObject
    ''' <summary>
    ''' Owner set from outside through Parent. It is separate from mData.Parent, which the
    ''' SAFConnect setter points at this wrapper.
    ''' </summary>
    Dim mParent As ISAFObject
    ''' <summary>
    ''' Last validation message copied from the engine by IsValid. It starts as an empty string, so
    ''' saErrorDescription returns that until a check fails.
    ''' </summary>
    Dim mErrorDescription As String = ""


    '/////////////////////////////////////////////////////////////////////////
    '//////////////// IMPLEMENTACION DE INTERFACES ///////////////////////////
    '/////////////////////////////////////////////////////////////////////////

    '=========================================================================
    '============================= ISAFObject
    '=========================================================================

    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' With no params supplied, a fresh set is built through the connection's parent. Because
        ' params is ByRef, the caller's variable receives it. When params is passed in, pID is
        ' ignored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A nonzero pID is written at path ID/1. For example, Execute("X", , 15) sends a set
            ' holding 15 there, while pID 0 sends the new set with nothing added.
            If Not pID = 0 Then SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
        End If
        ' The command name and params go to the engine unchanged, and the engine's result is
        ' returned as is.
        Return mData.Execute(name, params)
    End Function

    '********************************************************** InitFields
    Private Sub InitFields()
        Dim n As ISAFField
        Dim p As ISAFProperty

        ' Clear runs first so the list ends up holding only the definitions below, even if the
        ' engine already had fields.
        With mData.Fields
            .Clear()

            ' Each field follows the same steps: take a blank field from newField, set its name,
            ' type and attributes, then Add it. The object fields further down refer to the
            ' integer key fields by name.
            n = .newField
            With n
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SYS_ALLOWNULL) = True
                .Attributes(ISAFFieldAttributeEnum.SYS_TEXTSEARCH) = True
                ' ID is the primary index, which matches the Primary entry that Attributes reports
                ' under saIndexes.
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(n)

            n = .newField
            With n
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SYS_TEXTSEARCH) = True
            End With
            .Add(n)

            ' The four price fields share the currency type and the totalize attribute. The two
            ' date fields below are also marked totalize.
            n = .newField
            With n
                .Name = "PRICECUT"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SYS_TOTALIZE) = True
            End With
            .Add(n)

            n = .newField
            With n
                .Name = "PRICE"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SYS_TOTALIZE) = True
            End With
            .Add(n)

            n = .newField
            With n
                .Name = "OLDPRICE"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SYS_TOTALIZE) = True
            End With
            .Add(n)

            n = .newField
            With n
                .Name = "NEWPRICE"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SYS_TOTALIZE) = True
            End With
            .Add(n)

            n = .newField
            With n
                .Name = "ENDDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SYS_TOTALIZE) = True
            End With
            .Add(n)

            n = .newField
            With n
                .Name = "BEGINDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SYS_TOTALIZE) = True
            End With
            .Add(n)


            ' These three integer fields hold keys of other objects. Each is named as the
            ' LinkProperty value of a matching object field below.
            n = .newField
            With n
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SYS_TEXTSEARCH) = True
                .Attributes(ISAFFieldAttributeEnum.SYS_EXPORTABLE) = True
            End With
            .Add(n)

            n = .newField
            With n
                .Name = "IDGRUNIT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SYS_TEXTSEARCH) = True
                .Attributes(ISAFFieldAttributeEnum.SYS_EXPORTABLE) = True
            End With
            .Add(n)

            n = .newField
            With n
                .Name = "IDGRPRICELIST"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SYS_TEXTSEARCH) = True
                .Attributes(ISAFFieldAttributeEnum.SYS_EXPORTABLE) = True
                ' The non-unique index on IDGRPRICELIST matches the named index listed under
                ' saIndexes.
                .IndexType = IndexTypeEnum.SAFNonUniqueIndex
            End With
            .Add(n)

            ' Article link: LinkQuery ID=<?> with a LinkProperty named ID whose value is
            ' IDGRARTICLE pairs the linked object's ID with this record's IDGRARTICLE.
            n = .newField
            With n
                .Name = "GRARTICLE"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.lkChildRequired
                .LinkQuery = "ID=<?>"
                p = .LinkProperty
                p.Name = "ID"
                p.Value = "IDGRARTICLE"
            End With
            .Add(n)

            ' Unit link, built the same way as the article link but keyed on IDGRUNIT.
            n = .newField
            With n
                .Name = "GRUNIT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRUNIT"
                .LinkAttributes = LinkAttributeEnum.lkChildRequired
                .LinkQuery = "ID=<?>"
                p = .LinkProperty
                p.Name = "ID"
                p.Value = "IDGRUNIT"
            End With
            .Add(n)

            ' This link runs the other way: it reaches GRPRICELQUANTITY rows whose
            ' IDGRPRICELISTREL equals this record's ID. lkChildAuto and lkMultiLink are combined
            ' with Or as flags, and the same link appears in saLinkedBOs.
            n = .newField
            With n
                .Name = "GRPRICELQUANTITY"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRPRICELQUANTITY"
                .LinkAttributes = LinkAttributeEnum.lkChildAuto Or LinkAttributeEnum.lkMultiLink
                .LinkQuery = "IDGRPRICELISTREL=<?>"
                p = .LinkProperty
                p.Name = "IDGRPRICELISTREL"
                p.Value = "ID"
            End With
            .Add(n)

            ' Price list link, built the same way as the article link but keyed on IDGRPRICELIST.
            n = .newField
            With n
                .Name = "GRPRICELIST"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRPRICELIST"
                .LinkAttributes = LinkAttributeEnum.lkChildRequired
                .LinkQuery = "ID=<?>"
                p = .LinkProperty
                p.Name = "ID"
                p.Value = "IDGRPRICELIST"
            End With
            .Add(n)

        End With

        ' The base query reads every column of GRPRICELISTREL. Narrowing and sorting come through
        ' the Filter and Order properties.
        mData.Query = "SELECT * FROM GRPRICELISTREL"


    End Sub


    ''' <summary>
    ''' Fixed type name returned without asking the engine.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "GRPriceListRel"
        End Get
    End Property

    ''' <summary>
    ''' From here to LinkProperty, each member passes its arguments straight to mData and returns
    ''' the engine's answer. They fail if SAFConnect was never set.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.init

    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Return mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()

    End Function


    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function


    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Defaults are memberQuery True and deep and localQuery False, and they reach the engine
    ''' exactly as given.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, _
        Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' Without a direction argument the search starts with saFindFirst.
    ''' </summary>
    Private Function Find(ByVal vFind As String, _
        Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindFirst) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property


    ''' <summary>
    ''' rows -1 and start Nothing are passed on unchanged; what they select is decided by the
    ''' engine.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, _
        Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property [Field]( _
        ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object values, meaning reference types other than String, are stored directly on the
            ' named field, so a dotted name is not split for them.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Updating linked objects is switched on before the member object is read, and it
                ' stays on afterwards. Nothing here switches it off.
                mData.Attributes(ISAFObjectAttributeEnum.saQueryUpdate) = True
                ' The name is split at the first dot. For "GRARTICLE.NAME", the member is
                ' GRARTICLE and NAME is set on it. For "A.B.C", member A receives the write to
                ' "B.C" through its own Field.
                Dim lPos As Integer = InStr(1, pIndex, ".")
                ' The named member must hold an ISAFObject, and the value is written onto that
                ' object directly.
                Dim object1 As ISAFObject = mData.Field(Left(pIndex, lPos - 1))
                object1.Field(Mid(pIndex, lPos + 1)) = Value
            Else
                ' Plain names with non-object values go straight to the engine.
                mData.Field(pIndex) = Value
            End If
        End Set
    End Property


    Private Property [Order]() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property


    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property


    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim b As Boolean
            b = mData.IsValid
            ' A failed check returns False after saving the engine's message.
            If Not b Then
                ' The engine's validation text is kept so the saErrorDescription attribute can return
                ' it. It stays until another failed check overwrites it.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                Return False
            ElseIf mData.EOF Then
                Return True
            Else

                Return b
            End If
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Property Attributes( _
        ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Only the keys listed here are answered locally; every other key goes to the engine.
            ' The setter always forwards, so writing one of these keys does not change what the
            ' getter returns for it.
            Select Case index
                Case ISAFObjectAttributeEnum.saIndexes
                    Dim pm As ISAFParams

                    ' A new params set is built on every read, which needs mSAFConnect to be set.
                    pm = mSAFConnect.Parent.newISAFParams
                    ' The index list describes a clustered index on IDGRArticle, the
                    ' primary key on ID, and index I_GRPriceListRel_IDGRPRICELIST on IDGRPRICELIST
                    ' as its first field.
                    SAFServFunctions.ParamsValue(pm, New String() {"Clustered"}) = "IDGRArticle"
                    SAFServFunctions.ParamsValue(pm, New String() {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(pm, New String() {"I_GRPriceListRel_IDGRPRICELIST", "Field_1"}) = "IDGRPRICELIST"

                    Return pm
                Case ISAFObjectAttributeEnum.saLinkedBOs
                    ' One row per linked object, holding the object name, its linking field and a
                    ' flag. The only entry is GRPriceLQuantity through IDGRPRICELISTREL, which
                    ' mirrors the GRPRICELQUANTITY field.
                    Return New Object(,) {{"GRPriceLQuantity", "IDGRPRICELISTREL", False}}
                Case ISAFObjectAttributeEnum.saErrorDescription
                    Return mErrorDescription
                ' saDoBeginTrans and saIsTemplate both return False here, whatever the engine
                ' holds.
                Case ISAFObjectAttributeEnum.saDoBeginTrans
                    Return False
                Case ISAFObjectAttributeEnum.saIsTemplate
                    Return False

                Case ISAFObjectAttributeEnum.saObjectClass
                    ' Fixed class number, returned without consulting the engine.
                    Return 3008
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            mData.Attributes(index) = Value
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The connection is stored on every assignment, but only the first one reaches the
            ' engine.
            mSAFConnect = Value

            ' mData is created once. Later assignments skip this block, so InitFields does not run
            ' again.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent is pointed at this wrapper and SAFConnect is passed on before InitFields,
                ' which runs last because it fills mData.Fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If

        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent

        End Get
        Set(ByVal Value As ISAFObject)

            ' Only stored here. mData.Parent stays pointed at this wrapper.
            mParent = Value

        End Set
    End Property

End Class
