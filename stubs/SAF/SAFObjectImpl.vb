' Stand-in of the host framework: the generic record object that GetISAFObjectImpl hands to each
' business object, and that InitObject opens over a table or a SELECT statement. It holds the rows
' of its query in memory, like a client-side recordset, and writes each saved row back to SQLite.

Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace SAFTypeLibNET

    Public Class SAFObjectImpl
        Implements ISAFObject

        Private Class Row
            Public Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            ''' <summary>
            ''' The values before the first edit since the row was read or saved; Nothing when unedited.
            ''' </summary>
            Public Original As Dictionary(Of String, Object)
            Public IsNew As Boolean
        End Class

        Private mConnect As SAFConnect
        Private ReadOnly mFields As New SAFFields
        Private mColumns As New List(Of String)
        Private mRows As New List(Of Row)
        Private mPos As Integer
        Private mPosBeforeAddNew As Integer
        ''' <summary>
        ''' The linked objects read through the current row's link fields.
        ''' </summary>
        Private ReadOnly mLinks As New Dictionary(Of String, ISAFObject)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mAttributes As New Dictionary(Of ISAFObjectAttributeEnum, Object)
        Private ReadOnly mLinkProperty As New SAFProperty

        ''' <summary>
        ''' The table a query "SELECT * FROM X" names, else "".
        ''' </summary>
        Friend Shared Function TableOf(ByVal query As String) As String
            Return Regex.Match(If(query, ""), "^\s*SELECT\s+\*\s+FROM\s+\[?(\w+)\]?\s*$", RegexOptions.IgnoreCase).Groups(1).Value
        End Function

        ''' <summary>
        ''' True for an object over a SELECT statement, which is read only whatever the statement.
        ''' </summary>
        Private ReadOnly mStatement As Boolean

        Friend Sub New(Optional ByVal statement As Boolean = False)
            mStatement = statement
        End Sub

        Private ReadOnly Property Table As String
            Get
                Return If(mStatement, "", TableOf(Query))
            End Get
        End Property

#Region " Data "

        Public Function Init() As Boolean Implements ISAFObject.Init
            If Table <> "" Then UpdateTableStruc()
            Return Requery()
        End Function

        ''' <summary>
        ''' Creates the table when missing (ID plus a column per field that is not a link) and adds
        ''' the columns it lacks.
        ''' </summary>
        Private Function UpdateTableStruc() As Boolean
            Dim existing = mConnect.Columns(Table)
            If existing.Count = 0 Then
                mConnect.Run("CREATE TABLE [" & Table & "] (ID INTEGER PRIMARY KEY AUTOINCREMENT)")
                existing.Add("ID")
            End If
            For Each f In mFields.Items
                If Not f.IsLink AndAlso Not existing.Contains(f.Name, StringComparer.OrdinalIgnoreCase) Then
                    mConnect.Run("ALTER TABLE [" & Table & "] ADD COLUMN [" & f.Name & "] " & ColumnType(f.FType))
                End If
            Next
            Return True
        End Function

        Private Shared Function ColumnType(ByVal type As SAFDataType) As String
            Select Case type
                Case SAFDataType.SAFChar : Return "TEXT DEFAULT ''"
                Case SAFDataType.SAFDouble : Return "REAL DEFAULT 0"
                Case SAFDataType.SAFDateTime : Return "TEXT"
                Case Else : Return "INTEGER DEFAULT 0"
            End Select
        End Function

        Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Dim sql = If(Table <> "", "SELECT * FROM [" & Table & "]", TSql.Rewrite(Query))
            If Filter <> "" OrElse Order <> "" Then
                If Table = "" Then sql = "SELECT * FROM (" & sql & ")"
                If Filter <> "" Then sql &= " WHERE " & TSql.Rewrite(Filter)
                If Order <> "" Then sql &= " ORDER BY " & Order
            End If
            Dim result = mConnect.Read(sql)
            mColumns = result.Columns
            mRows = New List(Of Row)
            For Each values In result.Rows
                Dim r As New Row
                For i = 0 To mColumns.Count - 1
                    r.Values(mColumns(i)) = FromDb(values(i), mFields.Find(mColumns(i)))
                Next
                mRows.Add(r)
            Next
            MoveTo(0)
            Return True
        End Function

        ''' <summary>
        ''' A stored value as the field's type reads it: dates from text, yes/no from 1/0.
        ''' </summary>
        Private Shared Function FromDb(ByVal value As Object, ByVal f As SAFField) As Object
            If f Is Nothing OrElse IsDBNull(value) Then Return value
            Select Case f.FType
                Case SAFDataType.SAFDateTime : Return Date.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
                Case SAFDataType.SAFBoolean : Return CLng(value) <> 0
                Case SAFDataType.SAFChar : Return CStr(value)
                Case Else : Return value
            End Select
        End Function

        ''' <summary>
        ''' A value set on a field, in the field's type. A date put in a number field becomes its
        ''' day count, as a date in a COM variant does.
        ''' </summary>
        Private Shared Function Coerce(ByVal value As Object, ByVal f As SAFField) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            If f Is Nothing Then Return value
            Select Case f.FType
                Case SAFDataType.SAFChar : Return CStr(value)
                Case SAFDataType.SAFBoolean : Return CBool(value)
                Case SAFDataType.SAFDateTime : Return CDate(value)
                Case SAFDataType.SAFDouble : Return If(TypeOf value Is Date, CDate(value).ToOADate(), CDbl(value))
                Case Else : Return CLng(value)
            End Select
        End Function

        Private Function CurrentRow() As Row
            If EOF OrElse BOF Then Throw New InvalidOperationException("No current record in " & SAFType)
            Return mRows(mPos)
        End Function

        Private Sub CheckWritable()
            If Table = "" Then Throw New InvalidOperationException("The statement object is read only")
        End Sub

        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            CheckWritable()
            Dim r As New Row With {.IsNew = True}
            For Each column In mColumns
                r.Values(column) = DBNull.Value
            Next
            For Each f In mFields.Items
                If Not f.IsLink Then r.Values(f.Name) = NewValue(f)
            Next
            r.Values("ID") = NextID()
            mPosBeforeAddNew = mPos
            mRows.Add(r)
            MoveTo(mRows.Count - 1)
            mAttributes.Remove(ISAFObjectAttributeEnum.saErrorDescription)
            Return True
        End Function

        Private Shared Function NewValue(ByVal f As SAFField) As Object
            If f.DefaultValue IsNot Nothing Then Return Coerce(f.DefaultValue, f)
            Select Case f.FType
                Case SAFDataType.SAFChar : Return ""
                Case SAFDataType.SAFDateTime : Return DBNull.Value
                Case Else : Return Coerce(0, f)
            End Select
        End Function

        ''' <summary>
        ''' The next free ID: past the table's rows, its sequence (IDs of deleted rows are not taken
        ''' again) and the rows added here and not saved yet.
        ''' </summary>
        Private Function NextID() As Integer
            Dim stored = CInt(mConnect.Scalar("SELECT MAX(n) FROM (SELECT IFNULL(MAX(ID), 0) AS n FROM [" & Table & "] UNION ALL SELECT seq FROM sqlite_sequence WHERE name = @p0 COLLATE NOCASE)", Table))
            Return Math.Max(stored, mRows.Select(Function(r) CInt(r.Values("ID"))).DefaultIfEmpty(0).Max()) + 1
        End Function

        ''' <summary>
        ''' Inserts a new row or writes the edited one; then, while "update linked objects too" is
        ''' set, saves the linked objects read through this row. Clears the error description.
        ''' </summary>
        Public Function Update() As Boolean Implements ISAFObject.Update
            CheckWritable()
            Dim r = CurrentRow()
            Dim columns = mColumns.Where(Function(c) r.Values.ContainsKey(c)).ToList()
            Dim values = columns.Select(Function(c) r.Values(c)).ToList()
            Dim names = Enumerable.Range(0, columns.Count).Select(Function(i) "@p" & i)
            If r.IsNew Then
                mConnect.Run("INSERT INTO [" & Table & "] ([" & String.Join("], [", columns) & "]) VALUES (" & String.Join(", ", names) & ")", values.ToArray())
            ElseIf r.Original IsNot Nothing Then
                values.Add(r.Values("ID"))
                mConnect.Run("UPDATE [" & Table & "] SET " & String.Join(", ", columns.Select(Function(c, i) "[" & c & "] = @p" & i)) & " WHERE ID = @p" & columns.Count, values.ToArray())
            End If
            r.IsNew = False
            r.Original = Nothing
            Dim saved = True
            If CBool(If(Attributes(ISAFObjectAttributeEnum.saQueryUpdate), False)) Then
                For Each link In mLinks.Values
                    If Not link.EOF AndAlso Not link.Update() Then saved = False
                Next
            End If
            mAttributes.Remove(ISAFObjectAttributeEnum.saErrorDescription)
            Return saved
        End Function

        ''' <summary>
        ''' Drops the pending edit: a new row goes, and the record current before AddNew is current
        ''' again; an edited row gets its values back.
        ''' </summary>
        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            If EOF OrElse BOF Then Return False
            Dim r = mRows(mPos)
            If r.IsNew Then
                mRows.RemoveAt(mPos)
                MoveTo(Math.Max(mPosBeforeAddNew, 0))
            ElseIf r.Original IsNot Nothing Then
                r.Values = r.Original
                r.Original = Nothing
                mLinks.Clear()
            End If
            Return True
        End Function

        Public Function Delete() As Boolean Implements ISAFObject.Delete
            CheckWritable()
            Dim r = CurrentRow()
            If Not r.IsNew Then mConnect.Run("DELETE FROM [" & Table & "] WHERE ID = @p0", r.Values("ID"))
            mRows.RemoveAt(mPos)
            MoveTo(mPos)
            Return True
        End Function

        Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
            If name = "UpdateTableStruc" AndAlso Table <> "" Then Return UpdateTableStruc()
            Throw New NotSupportedException(SAFType & " has no action " & name)
        End Function

        Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            Dim items = CType(newFields, SAFFields).Items.ToList()
            mFields.Clear()
            mFields.Items.AddRange(items)
            Return UpdateTableStruc()
        End Function

#End Region

#Region " Fields "

        ''' <summary>
        ''' A field of the current row; a link field gives the linked object, opened with its
        ''' LinkQuery where "&lt;?&gt;" stands for this row's value of the field LinkProperty.Value names.
        ''' </summary>
        Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
            Get
                Dim f = mFields.Find(pIndex)
                If f IsNot Nothing AndAlso f.IsLink Then Return Linked(f)
                Dim r = CurrentRow()
                If Not r.Values.ContainsKey(pIndex) Then Throw New ArgumentException("Field " & pIndex & " not found in " & SAFType)
                Return r.Values(pIndex)
            End Get
            Set(ByVal value As Object)
                CheckWritable()
                Dim f = mFields.Find(pIndex)
                If f IsNot Nothing AndAlso f.IsLink Then
                    mLinks(pIndex) = CType(value, ISAFObject)
                    Return
                End If
                Dim r = CurrentRow()
                If Not r.Values.ContainsKey(pIndex) Then Throw New ArgumentException("Field " & pIndex & " not found in " & SAFType)
                If r.Original Is Nothing Then r.Original = New Dictionary(Of String, Object)(r.Values, StringComparer.OrdinalIgnoreCase)
                r.Values(pIndex) = Coerce(value, f)
                For Each link In mFields.Items.Where(Function(l) l.IsLink AndAlso String.Equals(CStr(l.LinkProperty.Value), pIndex, StringComparison.OrdinalIgnoreCase))
                    mLinks.Remove(link.Name)
                Next
            End Set
        End Property

        Private Function Linked(ByVal f As SAFField) As ISAFObject
            Dim obj As ISAFObject = Nothing
            If mLinks.TryGetValue(f.Name, obj) Then Return obj
            Dim key = CurrentRow().Values(CStr(f.LinkProperty.Value))
            Dim literal As String
            If IsDBNull(key) Then
                literal = "NULL"
            ElseIf IsNumeric(key) Then
                literal = CLng(key).ToString(Globalization.CultureInfo.InvariantCulture)
            Else
                literal = "'" & Replace(CStr(key), "'", "''") & "'"
            End If
            obj = mConnect.Parent.InitObject(f.LinkObject, "", Replace(f.LinkQuery, "<?>", literal))
            mLinks(f.Name) = obj
            Return obj
        End Function

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            Dim names As List(Of String)
            If fields Is Nothing Then
                names = mColumns
            ElseIf TypeOf fields Is String Then
                names = New List(Of String) From {CStr(fields)}
            Else
                names = CType(fields, IEnumerable).Cast(Of Object).Select(Function(n) CStr(n)).ToList()
            End If
            If start IsNot Nothing Then MoveTo(CInt(start))
            Dim read As New List(Of Row)
            Do While Not EOF AndAlso (rows < 0 OrElse read.Count < rows)
                read.Add(CurrentRow())
                MoveTo(mPos + 1)
            Loop
            Dim result(names.Count - 1, read.Count - 1) As Object
            For i = 0 To names.Count - 1
                For j = 0 To read.Count - 1
                    result(i, j) = read(j).Values(names(i))
                Next
            Next
            Return result
        End Function

#End Region

#Region " Navigation "

        Private Sub MoveTo(ByVal position As Integer)
            mPos = Math.Max(-1, Math.Min(position, mRows.Count))
            mLinks.Clear()
        End Sub

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            MoveTo(0)
            Return Not EOF
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            MoveTo(mRows.Count - 1)
            Return Not BOF
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            MoveTo(mPos + 1)
            Return Not EOF
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            MoveTo(mPos - 1)
            Return Not BOF
        End Function

        Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
            MoveTo(If(start Is Nothing, mPos, CInt(start)) + off)
            Return Not EOF AndAlso Not BOF
        End Function

        ''' <summary>
        ''' Moves to the first row that matches the expression (SQL, on the row's values); EOF and
        ''' False when none does.
        ''' </summary>
        Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
            Dim columns = String.Join(", ", mColumns.Select(Function(c, i) "@p" & i & " AS [" & c & "]"))
            For i = 0 To mRows.Count - 1
                Dim r = mRows(i)
                Dim values = mColumns.Select(Function(c) r.Values(c)).ToArray()
                If mConnect.Scalar("SELECT 1 FROM (SELECT " & columns & ") WHERE " & TSql.Rewrite(vFind), values) IsNot Nothing Then
                    MoveTo(i)
                    Return True
                End If
            Next
            MoveTo(mRows.Count)
            Return False
        End Function

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mPos < 0 OrElse mRows.Count = 0
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mPos >= mRows.Count
            End Get
        End Property

        ''' <summary>
        ''' The current row's position; setting it moves there.
        ''' </summary>
        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mPos
            End Get
            Set(ByVal value As Object)
                MoveTo(CInt(value))
            End Set
        End Property

#End Region

#Region " Properties "

        ''' <summary>
        ''' False while an error description is set.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return CStr(Attributes(ISAFObjectAttributeEnum.saErrorDescription)) = ""
            End Get
        End Property

        ''' <summary>
        ''' A store of values, which also answers whether the current row is new.
        ''' </summary>
        Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                If index = ISAFObjectAttributeEnum.saIsNewRecord Then Return Not EOF AndAlso Not BOF AndAlso mRows(mPos).IsNew
                Return mAttributes.GetValueOrDefault(index, If(index = ISAFObjectAttributeEnum.saErrorDescription, "", Nothing))
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return Table
            End Get
        End Property

        Public Property Query As String = "" Implements ISAFObject.Query

        Public Property Filter As String = "" Implements ISAFObject.Filter

        Public Property Order As String = "" Implements ISAFObject.Order

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        Public Property Tag As Object Implements ISAFObject.Tag

        Public Property Parent As ISAFObject Implements ISAFObject.Parent

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
            Set(ByVal value As ISAFConnect)
                mConnect = CType(value, SAFConnect)
            End Set
        End Property

#End Region

    End Class

End Namespace
