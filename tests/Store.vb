Imports System.IO
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Xunit

''' <summary>
''' A fresh store for one test, whose objects are opened the way the host opens them.
''' </summary>
Public Class Store

    Public ReadOnly Connect As ISAFConnect = New SAFConnect(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db"))

    Public Function Open(ByVal type As String, Optional ByVal filter As String = "", Optional ByVal order As String = "") As ISAFObject
        Return Connect.Parent.InitObject(type, "", filter, order)
    End Function

    ''' <summary>
    ''' Adds a record through the object of that type (name, value, name, value, …) and returns its ID.
    ''' </summary>
    Public Function Add(ByVal type As String, ByVal ParamArray pairs() As Object) As Integer
        Dim obj = Open(type, "0=1")
        obj.AddNew()
        For i = 0 To pairs.Length - 1 Step 2
            obj.Field(CStr(pairs(i))) = pairs(i + 1)
        Next
        Assert.True(obj.Update(), CStr(obj.Attributes(ISAFObjectAttributeEnum.saErrorDescription)))
        Return CInt(obj.Field("ID"))
    End Function

    Public Function Read(ByVal type As String, ByVal id As Integer, ByVal field As String) As Object
        Return Open(type, "ID=" & id).Field(field)
    End Function

    ''' <summary>
    ''' Params as the host builds them: the IDs as the "ID" list, then name, value pairs.
    ''' </summary>
    Public Function Params(ByVal ids() As Integer, ByVal ParamArray pairs() As Object) As ISAFParams
        Dim result = Connect.Parent.newISAFParams()
        For i = 0 To ids.Length - 1
            ParamsValue(result, "ID", CStr(i + 1)) = ids(i)
        Next
        For i = 0 To pairs.Length - 1 Step 2
            ParamsValue(result, CStr(pairs(i))) = pairs(i + 1)
        Next
        Return result
    End Function

End Class
