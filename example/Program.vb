' Does the host's part for the business objects of src/: opens them through the stand-in's
' InitObject and drives them through ISAFObject, one command a run.

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' Each run opens one store, does one command on one business object type, prints its result on
''' standard output and ends with an exit code: 0 for done, 1 for a failure reported through Fail, 2
''' for wrong arguments.
''' </summary>
Module Program

    ''' <summary>
    ''' Set once in Main from the store path in args(0), before Run; Open and the exec command reach
    ''' the application object through its Parent.
    ''' </summary>
    Private mConnect As SAFConnect

    ''' <summary>
    ''' The connection is made before the Try, so an exception while opening the store is not turned
    ''' into exit code 1 by the Catch.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        ' Every command needs at least the store, the type and the command name.
        If args.Length < 3 Then Return Usage()
        mConnect = New SAFConnect(args(0))
        Try
            Return Run(args)
        Catch ex As Exception
            Return Fail(ex.Message)
        End Try
    End Function

    Private Function Run(ByVal args() As String) As Integer
        Dim type = args(1)
        Dim obj As ISAFObject
        Select Case args(2)
            Case "add"
                ' The filter 0=1 matches no row, so the object opens empty and the row made by
                ' AddNew is the only one; Save takes the F=V pairs that follow "add".
                obj = Open(type, "0=1")
                obj.AddNew()
                Return Save(obj, args.Skip(3))
            Case "set"
                If args.Length < 4 Then Return Usage()
                ' CInt throws on an ID that is not a number, which Main reports as a failure, and
                ' it keeps the filter text a plain number.
                obj = Open(type, "ID=" & CInt(args(3)))
                ' EOF straight after opening means the filter matched no record.
                If obj.EOF Then Return Fail("no record " & args(3))
                Return Save(obj, args.Skip(4))
            Case "list"
                If args.Length < 5 Then Return Usage()
                obj = Open(type, args(3))
                Do While Not obj.EOF
                    ' args(4) is a comma-separated list of field names, so "list ID>2 Name,ID"
                    ' prints each matching row's Name and ID separated by a tab; appending ""
                    ' turns the value into text, Nothing giving an empty column.
                    Console.WriteLine(String.Join(vbTab, args(4).Split(","c).Select(Function(f) obj.Field(f) & "")))
                    obj.NextRec()
                Loop
            Case "validate"
                If args.Length < 4 Then Return Usage()
                obj = Open(type, "ID=" & CInt(args(3)))
                Console.WriteLine(obj.IsValid & vbTab & CStr(obj.Attributes(ISAFObjectAttributeEnum.saErrorDescription)))
            Case "delete"
                If args.Length < 4 Then Return Usage()
                obj = Open(type, "ID=" & CInt(args(3)))
                If obj.EOF Then Return Fail("no record " & args(3))
                Console.WriteLine(obj.Delete())
            Case "exec"
                If args.Length < 4 Then Return Usage()
                Dim params = mConnect.Parent.newISAFParams()
                ' Split with a count of 2 keeps any further "=" in the value.
                For Each pair In args.Skip(4).Select(Function(a) a.Split("="c, 2))
                    If pair.Length < 2 Then Return Usage()
                    ' A list of ids such as ID=3,7 is stored through ParamsValue under ID with the
                    ' keys "1" and "2", in the order given.
                    If pair(0) = "ID" Then
                        Dim ids = pair(1).Split(","c)
                        For i = 0 To ids.Length - 1
                            ParamsValue(params, "ID", CStr(i + 1)) = CInt(ids(i))
                        Next
                    Else
                        ParamsValue(params, pair(0)) = pair(1)
                    End If
                Next
                Dim target = ParamsValue(params, "TargetID")
                ' TargetID picks the record the action runs on; when ParamsValue gives Nothing for
                ' it, the object is opened with an empty filter.
                obj = Open(type, If(target Is Nothing, "", "ID=" & CInt(target)))
                ' The params are passed by reference, so the action can leave a ReturnID in them
                ' for the next line to print.
                Console.WriteLine(obj.Execute(args(3), params))
                If ParamsValue(params, "ReturnID") IsNot Nothing Then Console.WriteLine("ReturnID " & CStr(ParamsValue(params, "ReturnID")))
            Case "attributes"
                obj = Open(type, "0=1")
                For Each index As SAFParams In ParamsObject(obj.Attributes(ISAFObjectAttributeEnum.saIndexes), "")
                    Console.WriteLine(index.Name & " " & CStr(ParamsValue(index, "")) & String.Concat(ParamsObject(index, "").Cast(Of SAFParams).Select(Function(p) " " & p.Name & "=" & CStr(ParamsValue(p, "")))))
                Next
                Dim dependents = CType(obj.Attributes(ISAFObjectAttributeEnum.saLinkedBOs), Object(,))
                For row = 0 To dependents.GetUpperBound(0)
                    Console.WriteLine("dependent " & dependents(row, 0) & "." & dependents(row, 1) & " " & dependents(row, 2))
                Next
            Case Else
                Return Usage()
        End Select
        Return 0
    End Function

    Private Function Open(ByVal type As String, ByVal filter As String) As ISAFObject
        Return mConnect.Parent.InitObject(type, "", filter)
    End Function

    ''' <summary>
    ''' Sets each F=V on the current record, then, as the host does, IsValid and Update.
    ''' </summary>
    Private Function Save(ByVal obj As ISAFObject, ByVal pairs As IEnumerable(Of String)) As Integer
        For Each pair In pairs.Select(Function(a) a.Split("="c, 2))
            If pair.Length < 2 Then Return Usage()
            obj.Field(pair(0)) = pair(1)
        Next
        ' AndAlso means Update is only tried on a record that is already valid.
        If obj.IsValid AndAlso obj.Update() Then
            Console.WriteLine(obj.Field("ID"))
            Return 0
        End If
        ' A refused Update leaves its message on the inner object; IsValid takes it over.
        If obj.IsValid Then Return Fail("not saved")
        Return Fail(CStr(obj.Attributes(ISAFObjectAttributeEnum.saErrorDescription)))
    End Function

    ''' <summary>
    ''' Failure messages go to standard output, unlike the usage text, which goes to standard error.
    ''' </summary>
    Private Function Fail(ByVal message As String) As Integer
        Console.WriteLine(message)
        Return 1
    End Function

    Private Function Usage() As Integer
        Console.Error.WriteLine("usage: STORE TYPE add F=V ... | set ID F=V ... | list FILTER F1,F2,... | validate ID | delete ID | exec NAME [K=V ...] | attributes")
        Return 2
    End Function

End Module
