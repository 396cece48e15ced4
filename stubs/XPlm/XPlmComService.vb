' Stand-in for the host's global service (XPlmComService.CGlobalService). The host keeps one
' global service for all script engines of a session, so every instance here shares one state.
' Setting a FieldCollection that names a CALLBACKINPUTMETHOD hands the call to the in-process
' script engine (ProeEvent_CallBackNotify) and returns when it is done; setting ParameterList
' raises ParameterListEvent for the side that waits for the answer.
Imports XPlmComDataTypes

Namespace XPlmComService

    Public Interface IGlobalService
        Property ParameterList As IParameterList
    End Interface

    Public Class CGlobalService
        Implements IGlobalService

        Private Shared s_ParameterList As IParameterList
        Private Shared s_FieldCollection As IFieldCollection
        Private Shared s_Properties As CFieldCollection

        ''' <summary>ProgId or full name of the script engine that answers CALLBACKINPUTMETHOD calls.</summary>
        Public Shared Property InProcScriptEngine As String = "ValriNor.CScriptEngine"

        Public Shared Event ParameterListEvent(pParameterList As IParameterList)

        Public Property ParameterList As IParameterList Implements IGlobalService.ParameterList
            Get
                Return s_ParameterList
            End Get
            Set(value As IParameterList)
                s_ParameterList = value
                RaiseEvent ParameterListEvent(value)
            End Set
        End Property

        Public Property Properties As CFieldCollection
            Get
                Return s_Properties
            End Get
            Set(value As CFieldCollection)
                s_Properties = value
            End Set
        End Property

        Public Property FieldCollection As IFieldCollection
            Get
                Return s_FieldCollection
            End Get
            Set(value As IFieldCollection)
                s_FieldCollection = value
                If value IsNot Nothing AndAlso value.getItemByName2("CALLBACKINPUTMETHOD") <> "" Then
                    Dim request As New CXPlmDocument With {.ParameterList = New CParameterList With {.FieldCollection = value}}
                    Dim answer As New CXPlmDocument
                    XPlmComConnector.CXPlmUtilities.CreateScriptEngine(InProcScriptEngine).ProeEvent_CallBackNotify(request, answer)
                End If
            End Set
        End Property

        ''' <summary>A flag set in Properties; Nothing when it is not set.</summary>
        Public Function GetProperty(key As String) As String
            Return s_Properties?.getItemByName(key)?.StringValue
        End Function
    End Class

End Namespace
