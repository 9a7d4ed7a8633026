' Stand-in for the point-of-sale host program: its basic library (exceptions, debug console,
' numbers, strings, timers, translation), holding only what the driver and its callers use.

Namespace Exa.Basic.Exceptions
    Public Module mod_Exceptions
        ''' <summary>The answer of every job: Result, with a number and text when it failed.</summary>
        Public Class ExaException
            Public Enum enm_ExceptionTypes
                [Error]
                ErrorInfo
            End Enum

            Public Property Result As Boolean
            Public Property Description As String = String.Empty
            Public Property ErrNumber As Integer
            Public Property IsWarning As Boolean
            Public Property ExceptionType As enm_ExceptionTypes
            Public Property InnerException As ExaException

            ''' <summary>This description followed by those of the inner exceptions, a line each.</summary>
            Public Function GetFullDescription() As String
                If InnerException Is Nothing Then Return Description
                Return Description & vbNewLine & InnerException.GetFullDescription()
            End Function

            Friend Function Copy() As ExaException
                Return CType(MemberwiseClone(), ExaException)
            End Function
        End Class

        Public Function GetDefault() As ExaException
            Return New ExaException
        End Function

        Public Function [Get](ByVal EX As ExaException) As ExaException
            Return EX.Copy()
        End Function

        Public Function [Get](ByVal Text As String, ByVal Number As Integer) As ExaException
            Return New ExaException With {.Description = Text, .ErrNumber = Number}
        End Function

        Public Function [Get](ByVal Text As String, ByVal Inner As ExaException, ByVal Number As Integer, ByVal Type As ExaException.enm_ExceptionTypes) As ExaException
            Return New ExaException With {.Description = Text, .InnerException = Inner.Copy(), .ErrNumber = Number, .ExceptionType = Type}
        End Function

        Public Sub [Throw](ByVal Text As String, ByVal Number As Integer)
            Throw New ApplicationException(Text)
        End Sub
    End Module
End Namespace

Namespace Exa.Basic.Debug
    ''' <summary>The host's debug console; here its lines go to the trace listeners.</summary>
    Public Class cls_Console
        Public Enum enm_MessageTypes
            Information
            Warning
        End Enum
        Public Enum enm_CategoryTypes
            FiscalModule
        End Enum

        Public Sub _Write(ByVal Text As String, ByVal Value As String, ByVal Key As String, ByVal MessageType As enm_MessageTypes, ByVal Category As enm_CategoryTypes)
            _Write(Text, Value, Key, String.Empty, MessageType, Category)
        End Sub

        Public Sub _Write(ByVal Text As String, ByVal Value As String, ByVal Key As String, ByVal Device As String, ByVal MessageType As enm_MessageTypes, ByVal Category As enm_CategoryTypes)
            Trace.WriteLine(String.Join(" | ", MessageType, Category, Device, Text, Value, Key))
        End Sub
    End Class

    Public Module mod_Debug
        Public Console As New cls_Console
    End Module
End Namespace

Namespace Exa.Basic.Numerics
    Public Module mod_Numerics
        Public Function Val(Of T)(ByVal Text As String) As T
            Return CType(Convert.ChangeType(Val(Text), GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        End Function

        ''' <summary>The number in Text, read with a point as decimal separator; 0 when it is none.</summary>
        Public Function Val(ByVal Text As String) As Double
            Dim Value As Double
            Double.TryParse(Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Value)
            Return Value
        End Function

        ''' <summary>Value with a point as decimal separator and exactly Decimals decimals.</summary>
        Public Function Format_Point(ByVal Value As Double, ByVal Decimals As Integer, ByVal Flag As Boolean) As String
            Return Value.ToString("F" & Decimals, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace

Namespace Exa.Basic.Strings
    Public Module mod_Strings
        ''' <summary>Text padded with Fill to Length: after the text when AtEnd, else before it.</summary>
        Public Function InsertSpace(ByVal Text As String, ByVal Length As Integer, ByVal AtEnd As Boolean, ByVal Fill As String) As String
            If Text Is Nothing Then Text = String.Empty
            If AtEnd Then Return Text.PadRight(Math.Max(Length, 0), Fill(0))
            Return Text.PadLeft(Math.Max(Length, 0), Fill(0))
        End Function
    End Module
End Namespace

Namespace Exa.Basic.Timers
    Public Module mod_Timers
        Public Sub Pause(ByVal Milliseconds As Integer)
            Threading.Thread.Sleep(Milliseconds)
        End Sub
    End Module
End Namespace

Namespace Exa.Basic.IO
    ''' <summary>The host's serial port; the driver only declares one.</summary>
    Public Class SerialPort
    End Class
End Namespace

Namespace Exa.Application
    Public Module mod_Application
        ''' <summary>The host's translation; without a catalogue the text itself.</summary>
        Public Function TranslateText(ByVal Text As String) As String
            Return Text
        End Function
    End Module
End Namespace
