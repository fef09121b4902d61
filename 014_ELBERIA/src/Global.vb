' Holds the program name and fixed constants, and defines ILog, the logging contract behind the
' LogApplicativo, LogIntegrazione and LogUpgrade fields. ILog offers five levels: Fatal, Error,
' Warn, Info and Debug. Each level has a plain message overload, a message-plus-exception
' overload, and format overloads taking one to three arguments, a ParamArray, or an
' IFormatProvider. Because the fields are typed as ILog, any implementation can replace the
' FakeLogger they start with, without changing callers.
Partial Public Module [Global]

    Public Const CK1 As String = "CK1_PLACEHOLDER"
    Public Const CK2 As String = "CK2_PLACEHOLDER"
    Public Const mesi_scadenza_password As Integer = 3
    Public Const Nome_Programma As String = "SELTAREN 4 JALNENOR.net"

    ''' <summary>
    ''' Callers can check the Is*Enabled properties before composing a message. With FakeLogger
    ''' every one returns False.
    ''' </summary>
    Friend Interface ILog
        ReadOnly Property IsFatalEnabled As Boolean
        ReadOnly Property IsDebugEnabled As Boolean
        ReadOnly Property IsErrorEnabled As Boolean
        ReadOnly Property IsWarnEnabled As Boolean
        ReadOnly Property IsInfoEnabled As Boolean
        Sub [Error](message As Object)
        Sub [Error](message As Object, exception As Exception)
        Sub ErrorFormat(format As String, ParamArray args As Object())
        Sub ErrorFormat(format As String, arg0 As Object)
        Sub ErrorFormat(format As String, arg0 As Object, arg1 As Object)
        Sub ErrorFormat(format As String, arg0 As Object, arg1 As Object, arg2 As Object)
        Sub ErrorFormat(provider As System.IFormatProvider, format As String, ParamArray args As Object())
        Sub WarnFormat(provider As System.IFormatProvider, format As String, ParamArray args As Object())
        Sub FatalFormat(format As String, ParamArray args As Object())
        Sub FatalFormat(format As String, arg0 As Object)
        Sub FatalFormat(format As String, arg0 As Object, arg1 As Object)
        Sub FatalFormat(format As String, arg0 As Object, arg1 As Object, arg2 As Object)
        Sub FatalFormat(provider As System.IFormatProvider, format As String, ParamArray args As Object())
        Sub Fatal(message As Object)
        Sub Fatal(message As Object, exception As Exception)
        Sub WarnFormat(format As String, arg0 As Object, arg1 As Object, arg2 As Object)
        Sub WarnFormat(format As String, arg0 As Object)
        Sub Debug(message As Object, exception As Exception)
        Sub DebugFormat(format As String, ParamArray args As Object())
        Sub DebugFormat(format As String, arg0 As Object)
        Sub DebugFormat(format As String, arg0 As Object, arg1 As Object)
        Sub DebugFormat(format As String, arg0 As Object, arg1 As Object, arg2 As Object)
        Sub DebugFormat(provider As System.IFormatProvider, format As String, ParamArray args As Object())
        Sub Info(message As Object)
        Sub WarnFormat(format As String, arg0 As Object, arg1 As Object)
        Sub Info(message As Object, exception As Exception)
        Sub InfoFormat(format As String, arg0 As Object)
        Sub InfoFormat(format As String, arg0 As Object, arg1 As Object)
        Sub InfoFormat(format As String, arg0 As Object, arg1 As Object, arg2 As Object)
        Sub InfoFormat(provider As System.IFormatProvider, format As String, ParamArray args As Object())
        Sub Warn(message As Object)
        Sub Warn(message As Object, exception As Exception)
        Sub WarnFormat(format As String, ParamArray args As Object())
        Sub InfoFormat(format As String, ParamArray args As Object())
        Sub Debug(message As Object)
    End Interface

End Module
