' Replaces the host library XPlmComLog: a log manager that writes the log file its settings name,
' one line per entry, for the entries at or below the configured level. The log type (Type) is
' accepted but every type is written as plain text lines.
Imports System.IO
Imports XPlmComDataTypes

Namespace XPlmComLog

    Public Class LogManager
        Private m_File As String
        Private m_Level As Integer
        Private m_IncludeDate As Boolean
        Private ReadOnly m_Names As New Dictionary(Of String, String)

        Public ReadOnly Property Enabled As Boolean

        Public Sub RegisterName(tag As String, name As String)
            m_Names(tag) = name
        End Sub

        Public Sub Create(settings As IFieldCollection)
            m_File = settings.getItemByName2("File")
            m_Level = CInt(settings.getItemByName("LogLevel").Value)
            m_IncludeDate = String.Equals(settings.getItemByName2("IncludeDate"), "true", StringComparison.OrdinalIgnoreCase)
            If m_IncludeDate Then m_File = Path.Combine(Path.GetDirectoryName(m_File), Path.GetFileNameWithoutExtension(m_File) & "_" & DateTime.Now.ToString("yyyyMMdd") & Path.GetExtension(m_File))
            _Enabled = True
            Write("", 0, settings.getItemByName2("Title") & " " & settings.getItemByName2("Version"))
        End Sub

        Private Sub Write(tag As String, level As Integer, text As String)
            If Not Enabled OrElse level > m_Level Then Exit Sub
            Dim name As String = If(m_Names.ContainsKey(tag), m_Names(tag), tag)
            File.AppendAllText(m_File, String.Format("{0:yyyy-MM-dd HH:mm:ss} [{1}] {2} {3}{4}", DateTime.Now, level, name, text, Environment.NewLine))
        End Sub

        Public Sub Enter(tag As String, level As Integer, methodName As String)
            Write(tag, level, "Enter " & methodName)
        End Sub

        Public Sub Leave(tag As String, level As Integer)
            Write(tag, level, "Leave")
        End Sub

        Public Sub WriteInfo(tag As String, level As Integer, message As String)
            Write(tag, level, message)
        End Sub

        Public Sub WriteParameterList(tag As String, level As Integer, list As IParameterList, flag As Boolean)
            Write(tag, level, If(list Is Nothing, "(no parameter list)", Environment.NewLine & list.ToString()))
        End Sub

        Public Sub WriteError(tag As String, level As Integer, text As String)
            Write(tag, level, "ERROR " & text)
        End Sub
    End Class

End Namespace
