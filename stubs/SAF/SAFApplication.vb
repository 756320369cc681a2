' Stand-in of the host framework: the application object behind ISAFConnect.Parent. It translates
' texts from SAFTexts.txt, makes params, and opens objects the way the host does.

Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace SAFTypeLibNET

    Public Class SAFApplication
        Implements ISAFApplication

        Private ReadOnly mConnect As SAFConnect
        Private Shared mTexts As Dictionary(Of String, String)
        Private Shared mClasses As Dictionary(Of String, Type)

        Friend Sub New(ByVal connect As SAFConnect)
            mConnect = connect
        End Sub

        ''' <summary>
        ''' The text for key from SAFTexts.txt (lines key=text, the text taken as it stands), or the
        ''' key itself.
        ''' </summary>
        Public Function Translate(ByVal key As String, Optional ByVal language As SAFLanguageEnum = SAFLanguageEnum.saLanguageCurrent, Optional ByVal altLanguage As SAFLanguageEnum = SAFLanguageEnum.saLanguageDefault) As String Implements ISAFApplication.Translate
            If mTexts Is Nothing Then
                Dim texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each line In File.ReadAllLines(Path.Combine(Path.GetDirectoryName(GetType(SAFApplication).Assembly.Location), "SAFTexts.txt"))
                    Dim pos = line.IndexOf("="c)
                    If pos > 0 Then texts(line.Substring(0, pos)) = line.Substring(pos + 1)
                Next
                mTexts = texts
            End If
            Return If(mTexts.ContainsKey(key), mTexts(key), key)
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFApplication.newISAFParams
            Return New SAFParams()
        End Function

        ''' <summary>
        ''' A statement starting with SELECT gives a read-only object over it; a type name gives the
        ''' business object whose ProgId is "type_NET.type", else a generic object over the table of
        ''' that name. The object gets this connection, filter and order, and is initialised.
        ''' </summary>
        Public Function InitObject(ByVal source As String, Optional ByVal fields As String = "", Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal recordSetType As SAFRecordSetType = 0) As ISAFObject Implements ISAFApplication.InitObject
            Dim obj As ISAFObject
            Dim found As Type = Nothing
            If source.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                obj = New SAFObjectImpl(True) With {.Query = source}
            ElseIf BusinessClasses().TryGetValue(source & "_NET." & source, found) Then
                obj = CType(Activator.CreateInstance(found), ISAFObject)
            Else
                obj = New SAFObjectImpl With {.Query = "SELECT * FROM " & source}
            End If
            obj.SAFConnect = mConnect
            obj.Filter = filter
            obj.Order = order
            obj.Init()
            Return obj
        End Function

        ''' <summary>
        ''' The classes with a ProgId in the assemblies of the application's folder, by ProgId.
        ''' </summary>
        Private Shared Function BusinessClasses() As Dictionary(Of String, Type)
            If mClasses IsNot Nothing Then Return mClasses
            Dim classes As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
            For Each file In Directory.GetFiles(AppContext.BaseDirectory, "*.dll")
                Try
                    For Each candidate In Assembly.Load(AssemblyName.GetAssemblyName(file)).GetExportedTypes()
                        Dim progId = candidate.GetCustomAttribute(Of ProgIdAttribute)()
                        If progId IsNot Nothing AndAlso GetType(ISAFObject).IsAssignableFrom(candidate) Then classes(progId.Value) = candidate
                    Next
                Catch ex As Exception When TypeOf ex Is BadImageFormatException OrElse TypeOf ex Is FileLoadException OrElse TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is ReflectionTypeLoadException
                    ' not an assembly of this application
                End Try
            Next
            mClasses = classes
            Return classes
        End Function

    End Class

End Namespace
