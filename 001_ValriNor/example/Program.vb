' Example host: plays the XPLM host for one call. It creates the script engine by its ProgId as
' the host does, calls StartEventHandler, opens the models named with --open in the CAD stand-in,
' calls METHOD with a pInput built from Field=Value arguments (each --row Field=Value;Field=Value
' adds a row to the EdmCmdDataCollection table), prints pOutput and the global service's
' ParameterList, then calls ExitEventHandler.
'   ValriNor.Example.exe [--open FILE]... METHOD [Field=Value]... [--row Field=Value;...]...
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
                Dim row As New CFieldCollection
                For Each pair As String In args(i + 1).Split(";"c)
                    row.AddField(pair.Split("="c)(0), pair.Substring(pair.IndexOf("="c) + 1))
                Next
                rows.FieldCollectionTable.Add(row)
                i += 1
            ElseIf method Is Nothing Then
                method = args(i)
            ElseIf args(i).Contains("=") Then
                pInput.ParameterList.FieldCollection.AddField(args(i).Substring(0, args(i).IndexOf("="c)), args(i).Substring(args(i).IndexOf("="c) + 1))
            End If
            i += 1
        End While
        If method Is Nothing Then
            Console.Error.WriteLine("usage: ValriNor.Example.exe [--open FILE]... METHOD [Field=Value]... [--row Field=Value;...]...")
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
        Dim answer As IParameterList = New XPlmComService.CGlobalService().ParameterList
        If answer IsNot Nothing Then Console.Write(answer.ToString())

        engine.ExitEventHandler(New CXPlmDocument, New CXPlmDocument)
        Return 0
    End Function
End Module
