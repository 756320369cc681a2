' Stand-in of the host framework: its ServFunctions module, written from the calls in src/.

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace ServFunctions

    Public Module SAFServFunctions

        Private Function Node(ByVal params As ISAFParams, ByVal keys() As String, ByVal create As Boolean) As SAFParams
            Dim current As SAFParams = CType(params, SAFParams)
            For Each key In keys
                If current Is Nothing Then Exit For
                If key <> "" Then current = current.Child(key, create)
            Next
            Return current
        End Function

        ''' <summary>
        ''' The value at the path of keys below params ("" or no key: params' own value); Nothing
        ''' when the path is missing. Setting it creates the path.
        ''' </summary>
        Public Property ParamsValue(ByVal params As ISAFParams, ByVal ParamArray keys() As String) As Object
            Get
                Dim found = Node(params, keys, False)
                Return If(found Is Nothing, Nothing, found.Value)
            End Get
            Set(ByVal value As Object)
                Node(params, keys, True).Value = value
            End Set
        End Property

        ''' <summary>
        ''' The children of the entry key, in the order they were added.
        ''' </summary>
        Public Function ParamsObject(ByVal params As ISAFParams, ByVal key As String) As IEnumerable(Of ISAFParams)
            Dim found = Node(params, {key}, False)
            If found Is Nothing Then Return New List(Of ISAFParams)
            Return found.Children.Cast(Of ISAFParams).ToList()
        End Function

        Public Function ParamsCount(ByVal params As ISAFParams, ByVal key As String) As Integer
            Return ParamsObject(params, key).Count
        End Function

        ''' <summary>
        ''' A new code, unique in every table: prefix plus a GUID's 32 hex digits.
        ''' </summary>
        Public Function GetDXCode(ByVal obj As ISAFObject, Optional ByVal prefix As String = "") As String
            Return prefix & Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        ''' <summary>
        ''' A date as the quoted SQL literal the stored dates compare with. The callers pass both
        ''' flags False, and no caller asks for more.
        ''' </summary>
        Public Function SQLDate(ByVal value As Date, Optional ByVal withTime As Boolean = False, Optional ByVal local As Boolean = False) As String
            Return "'" & value.ToString(If(withTime, SAFConnect.DateFormat, "yyyy-MM-dd"), Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' Checks each unique index of the business object's index list (attribute 55, read through
        ''' obj.Parent) against the other rows of obj's table. Returns "" or a message naming the
        ''' index, its fields and their values.
        ''' </summary>
        Public Function CheckUniqueFields(ByVal obj As ISAFObject) As String
            Dim indexes = TryCast(obj.Parent.Attributes(ISAFObjectAttributeEnum.saIndexes), SAFParams)
            If indexes Is Nothing Then Return ""
            Dim connect = CType(obj.SAFConnect, SAFConnect)
            Dim table = SAFObjectImpl.TableOf(obj.Query)
            For Each index In indexes.Children
                If Not CBool(If(ParamsValue(index, "Unique"), False)) Then Continue For
                Dim where As String = "ID <> @p0"
                Dim values As New List(Of Object) From {obj.Field("ID")}
                Dim shown As New List(Of String)
                Dim n As Integer = 1
                Do While index.Exists("Field_" & n)
                    Dim column = CStr(ParamsValue(index, "Field_" & n)), value = obj.Field(column)
                    values.Add(value)
                    where &= " AND [" & column & "] = @p" & n & " COLLATE NOCASE"
                    shown.Add(column & " = '" & CStr(If(IsDBNull(value), "", value)) & "'")
                    n += 1
                Loop
                If CLng(connect.Scalar("SELECT COUNT(*) FROM [" & table & "] WHERE " & where, values.ToArray())) > 0 Then
                    Return index.Name & ": " & String.Join(", ", shown) & " already exists"
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Merges record id of obj's table into params' TargetID: every dependent column (the rows of
        ''' attribute 39, read through obj.Parent) whose table the store holds is pointed from id to
        ''' TargetID, then record id is deleted. False when id is TargetID or either record is missing.
        ''' </summary>
        Public Function AggrRec(ByVal obj As ISAFObject, ByVal id As Integer, ByVal params As ISAFParams) As Boolean
            Dim targetID = CInt(ParamsValue(params, "TargetID"))
            Dim connect = CType(obj.SAFConnect, SAFConnect)
            Dim table = SAFObjectImpl.TableOf(obj.Query)
            If id = targetID Then Return False
            If CLng(connect.Scalar("SELECT COUNT(*) FROM [" & table & "] WHERE ID IN (@p0, @p1)", id, targetID)) < 2 Then Return False
            Dim dependents = TryCast(obj.Parent.Attributes(ISAFObjectAttributeEnum.saLinkedBOs), Object(,))
            If dependents IsNot Nothing Then
                For row = 0 To dependents.GetUpperBound(0)
                    Dim dependent = CStr(dependents(row, 0)), column = CStr(dependents(row, 1))
                    If dependent <> "" AndAlso connect.Columns(dependent).Contains(column, StringComparer.OrdinalIgnoreCase) Then
                        connect.Run("UPDATE [" & dependent & "] SET [" & column & "] = @p0 WHERE [" & column & "] = @p1", targetID, id)
                    End If
                Next
            End If
            connect.Run("DELETE FROM [" & table & "] WHERE ID = @p0", id)
            Return True
        End Function

    End Module

End Namespace
