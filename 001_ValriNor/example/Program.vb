' Example host: plays the XPLM host for one call. It creates the script engine by its ProgId as
' the host does, calls StartEventHandler, opens the models named with --open in the CAD stand-in,
' calls METHOD with a pInput built from Field=Value arguments (each --row Field=Value;Field=Value
' adds a row to the EdmCmdDataCollection table, each --struct NAME Field=Value;... a structure,
' each --child Field=Value;... a child document), prints pOutput, the global service's
' ParameterList and the global source's error message, then calls ExitEventHandler.
'   ValriNor.Example.exe [--open FILE]... METHOD [Field=Value]... [--row Field=Value;...]...
'                        [--struct NAME Field=Value;...]... [--child Field=Value;...]...
Imports System.Reflection
Imports XPlmComDataTypes

Module Program
    Function Main(args As String()) As Integer
        Dim method As String = Nothing
        Dim opens As New List(Of String)
        Dim pInput As New CXPlmDocument With {.ParameterList = New CParameterList}
        Dim rows As CTable = Nothing
        Dim i As Integer = 0
        While i < args.Length
            If args(i) = "--open" AndAlso i + 1 < args.Length Then
                opens.Add(args(i + 1))
                i += 1
            ElseIf args(i) = "--row" AndAlso i + 1 < args.Length Then
                If rows Is Nothing Then
                    rows = New CTable With {.Name = "EdmCmdDataCollection"}
                    pInput.ParameterList.FieldCollection.AddField("EdmCmdDataCollection", rows)
                    pInput.ParameterList.TableCollection.Add(rows)
                End If
                rows.FieldCollectionTable.Add(Fields(args(i + 1)))
                i += 1
            ElseIf args(i) = "--struct" AndAlso i + 2 < args.Length Then
                pInput.ParameterList.StructureCollection.Add(New CStructure With {.Name = args(i + 1), .FieldCollection = Fields(args(i + 2))})
                i += 2
            ElseIf args(i) = "--child" AndAlso i + 1 < args.Length Then
                If pInput.Children Is Nothing Then pInput.Children = New CXPlmDocumentCollection
                pInput.Children.Add(New CXPlmDocument With {.ParameterList = New CParameterList With {.FieldCollection = Fields(args(i + 1))}})
                i += 1
            ElseIf method Is Nothing Then
                method = args(i)
            ElseIf args(i).Contains("=") Then
                pInput.ParameterList.FieldCollection.AddField(args(i).Substring(0, args(i).IndexOf("="c)), args(i).Substring(args(i).IndexOf("="c) + 1))
            End If
            i += 1
        End While
        If method Is Nothing Then
            Console.Error.WriteLine("usage: ValriNor.Example.exe [--open FILE]... METHOD [Field=Value]... [--row Field=Value;...]... [--struct NAME Field=Value;...]... [--child Field=Value;...]...")
            Return 2
        End If

        Assembly.Load("ValriNor")
        Dim engine As Object = XPlmComConnector.CXPlmUtilities.CreateScriptEngine("ValriNor.CScriptEngine")
        engine.StartEventHandler(New CXPlmDocument, New CXPlmDocument)
        Dim cad As New XPlmCreoParametricConnector.CCreoParametric
        For Each model As String In opens
            cad.Open(model)
        Next

        Dim pOutput As New CXPlmDocument
        Dim target As MethodInfo = engine.GetType().GetMethod(method, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        If target Is Nothing Then
            Console.Error.WriteLine("No entry point " & method)
            Return 2
        End If
        Dim callArgs As Object()
        If target.GetParameters()(0).ParameterType.GetElementType() Is GetType(IParameterList) Then
            callArgs = {pInput.ParameterList, New CParameterList}
        Else
            callArgs = {pInput, pOutput}
        End If
        Dim result As Object = target.Invoke(engine, callArgs)

        If result IsNot Nothing Then Console.WriteLine("Result: " & result.ToString())
        Console.WriteLine("pOutput:")
        Console.Write(callArgs(1).ToString())
        Console.WriteLine("ParameterList:")
        Dim service As New XPlmComService.CGlobalService()
        If service.ParameterList IsNot Nothing Then Console.Write(service.ParameterList.ToString())
        ' The global source of the error message: the service's field ErrorMessage, or the temp file
        ' ErrorMessage.txt when PDMPUseFileForErrorMessageTransfer is "1" or "true".
        Dim errorText As String = If(service.FieldCollection Is Nothing, "", service.FieldCollection.getItemByName2("ErrorMessage"))
        Dim errorFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "ErrorMessage.txt")
        If {"1", "true"}.Contains(LCase(New XPlmComConnector.CXPlmClassFactory().Create().GetProperty("PDMPUseFileForErrorMessageTransfer"))) AndAlso IO.File.Exists(errorFile) Then errorText = IO.File.ReadAllText(errorFile)
        If errorText <> "" Then Console.WriteLine("ErrorMessage = " & errorText)

        engine.ExitEventHandler(New CXPlmDocument, New CXPlmDocument)
        Return 0
    End Function

    ''' <summary>The fields of "Field=Value;Field=Value".</summary>
    Private Function Fields(text As String) As CFieldCollection
        Dim fc As New CFieldCollection
        For Each pair As String In text.Split(";"c)
            fc.AddField(pair.Split("="c)(0), pair.Substring(pair.IndexOf("="c) + 1))
        Next
        Return fc
    End Function
End Module
