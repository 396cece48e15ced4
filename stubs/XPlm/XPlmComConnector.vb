' Replaces the host library XPlmComConnector: the XPLM utilities, the application object and its
' class factory. The XPLM root folder is the stubs' own setting, the environment variable
' XPlmRootDir; it holds the configuration files: properties.xml (the XPLM properties),
' messages.xml (the message texts) and the transaction files such as
' PDMPCreoParametricTransaction.xml, all in the <Parameter> form of XPlmComDataTypes.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports XPlmComDataTypes

Namespace XPlmComConnector

    Public Class CXPlmUtilities
        Implements IXPlmUtilities

        Public Function GetRootDir() As String Implements IXPlmUtilities.GetRootDir
            Dim root As String = If(Environment.GetEnvironmentVariable("XPlmRootDir"), "")
            If root.Length > 0 AndAlso Not root.EndsWith(Path.DirectorySeparatorChar) Then root &= Path.DirectorySeparatorChar
            Return root
        End Function

        ''' <summary>The files are read at every call, so there is nothing to load in advance.</summary>
        Public Sub ReadXmlConfigurationFiles() Implements IXPlmUtilities.ReadXmlConfigurationFiles
            If Not Directory.Exists(GetRootDir()) Then Throw New DirectoryNotFoundException("XPlmRootDir is not set to an existing folder")
        End Sub

        ''' <summary>The property with its %VARIABLES% expanded; Nothing when it is not set.</summary>
        Public Function GetProperty(key As String) As String Implements IXPlmUtilities.GetProperty
            Dim value As String = ReadValue("properties.xml", key)
            Return If(value Is Nothing, Nothing, Environment.ExpandEnvironmentVariables(value))
        End Function

        Public Function GetMessage(key As String) As String
            Return ReadValue("messages.xml", key)
        End Function

        ''' <summary>Nothing when the file or the field is missing.</summary>
        Friend Function ReadValue(fileName As String, key As String) As String
            Dim file As String = GetRootDir() & fileName
            If Not IO.File.Exists(file) Then Return Nothing
            Dim field As IField = CParameterList.FromXml(XElement.Load(file)).FieldCollection.getItemByName(key)
            Return field?.StringValue
        End Function

        ''' <summary>
        ''' The &lt;Parameter Name="alias"&gt; element of the file as a new list, each "{Name}" in a
        ''' field value filled from the input's fields; Nothing for an alias the file does not define.
        ''' </summary>
        Public Function GetXmlParameterList(xmlFile As String, [alias] As String, input As Object) As IParameterList
            Dim inputFields As IFieldCollection = Nothing
            If TypeOf input Is IXPlmDocument AndAlso DirectCast(input, IXPlmDocument).ParameterList IsNot Nothing Then
                inputFields = DirectCast(input, IXPlmDocument).ParameterList.FieldCollection
            ElseIf TypeOf input Is IParameterList Then
                inputFields = DirectCast(input, IParameterList).FieldCollection
            End If
            Dim node As XElement = XElement.Load(ConfigFile(xmlFile)).Elements("Parameter").FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("Name")), [alias], StringComparison.OrdinalIgnoreCase))
            If node Is Nothing Then Return Nothing
            Return CParameterList.FromXml(node, inputFields)
        End Function

        ''' <summary>The first element named nodeName in the file, read as a parameter list.</summary>
        Public Function GetXmlParameterList3(xmlFile As String, nodeName As String, input As Object) As IParameterList Implements IXPlmUtilities.GetXmlParameterList3
            Dim root As XElement = XElement.Load(ConfigFile(xmlFile))
            Dim node As XElement = If(root.Name.LocalName = nodeName, root, root.Descendants(nodeName).FirstOrDefault())
            If node Is Nothing Then Throw New ArgumentException(String.Format("No xml-node with name ""{0}""", nodeName))
            Return CParameterList.FromXml(node)
        End Function

        Private Function ConfigFile(xmlFile As String) As String
            If Path.IsPathRooted(xmlFile) Then Return xmlFile
            Return GetRootDir() & xmlFile
        End Function

        Public Function GetNameByPath(fullName As String) As String
            Return fullName.Substring(fullName.LastIndexOfAny({"\"c, "/"c}) + 1)
        End Function

        Public Function GetPathByFullname(fullName As String) As String
            Dim index As Integer = fullName.LastIndexOfAny({"\"c, "/"c})
            If index < 0 Then Return ""
            Return fullName.Substring(0, index)
        End Function

        Public Function GetExtension(fullName As String) As String
            Dim name As String = GetNameByPath(fullName)
            If name.IndexOf("."c) < 0 Then Return ""
            Return name.Substring(name.LastIndexOf("."c) + 1)
        End Function

        Public Function FileExist2(fullName As String) As Boolean
            Return File.Exists(fullName)
        End Function

        ''' <summary>Mode 6 asks for read and write access: False for a missing or read-only file.</summary>
        Public Function FileAccess(fullName As String, mode As Integer) As Boolean
            If Not File.Exists(fullName) Then Return False
            Return (mode And 2) = 0 OrElse (File.GetAttributes(fullName) And FileAttributes.ReadOnly) = 0
        End Function

        Public Sub FileCopy(source As String, target As String)
            File.Copy(source, target, True)
        End Sub

        Public Sub FileRemove(fullName As String)
            File.Delete(fullName)
        End Sub

        Public Function GetFileStamp(fullName As String) As Object
            Return File.GetLastWriteTime(fullName).ToString("yyyy-MM-dd HH:mm:ss")
        End Function

        ''' <summary>Starts the program of the command line with the rest as its arguments.</summary>
        Public Sub Exec(commandLine As String, mode As Integer)
            Dim parts As String() = commandLine.Trim().Split({" "c}, 2)
            Process.Start(New ProcessStartInfo(parts(0), If(parts.Length > 1, parts(1), "")) With {.UseShellExecute = False})
        End Sub

        ''' <summary>Creates the script engine named by its ProgId or full name and calls the method by name.</summary>
        Public Sub RunMacro2(scriptEngine As String, methodName As String, pInput As IXPlmDocument, pOutput As IXPlmDocument)
            Dim engine As Object = CreateScriptEngine(scriptEngine)
            If engine Is Nothing Then Throw New ArgumentException("Unknown script engine " & scriptEngine)
            Dim args As Object() = {pInput, pOutput}
            engine.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase, Nothing, engine, args)
        End Sub

        ''' <summary>A new instance of the loaded class whose ProgId attribute or full name fits; Nothing if none does.</summary>
        Public Shared Function CreateScriptEngine(progId As String) As Object
            For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                End Try
                For Each t As Type In types
                    Dim attr = CType(Attribute.GetCustomAttribute(t, GetType(Runtime.InteropServices.ProgIdAttribute)), Runtime.InteropServices.ProgIdAttribute)
                    If String.Equals(t.FullName, progId, StringComparison.OrdinalIgnoreCase) OrElse (attr IsNot Nothing AndAlso String.Equals(attr.Value, progId, StringComparison.OrdinalIgnoreCase)) Then
                        Return Activator.CreateInstance(t)
                    End If
                Next
            Next
            Return Nothing
        End Function
    End Class

    Public Interface IXPlmUtilities
        Function GetRootDir() As String
        Sub ReadXmlConfigurationFiles()
        Function GetProperty(key As String) As String
        Function GetXmlParameterList3(xmlFile As String, nodeName As String, input As Object) As IParameterList
    End Interface

    ''' <summary>The name under which the C# tool creates the utilities.</summary>
    Public Class CXPlmUtilitiesClass
        Inherits CXPlmUtilities
    End Class

    Public Class CXPlmComApplication
        Private ReadOnly m_Utilities As New CXPlmUtilities

        ''' <summary>Nothing for a missing key.</summary>
        Public Function GetProperty(key As String) As String
            Return m_Utilities.GetProperty(key)
        End Function

        Public Function GetMessage(key As String) As String
            Return If(m_Utilities.GetMessage(key), "")
        End Function
    End Class

    Public Class CXPlmClassFactory
        Private Shared s_Application As CXPlmComApplication

        Public Function Create() As CXPlmComApplication
            If s_Application Is Nothing Then s_Application = New CXPlmComApplication
            Return s_Application
        End Function

        Public Sub Destroy()
            s_Application = Nothing
        End Sub
    End Class

End Namespace
