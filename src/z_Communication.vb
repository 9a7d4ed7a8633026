' Drives one fiscal printer connection through the native communication library. Initialize stores
' the link choice. Open connects, checks and repairs the device state, then loads payment, model,
' serial and cashier data. After that the receipt, journal and report methods talk to the device.
' Close records whether a daily balance is due and disconnects. Most requests go through the
' three-argument SendCommand, which sends a named command with a parameter string and returns the
' reply text; callers split that text on tabs and parse fields by position. Instance fields carry
' the handle, last state number, payment registration, payment names and current operation type
' between calls.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Exa.Basic.Numerics


''' <summary>
''' Wraps GalteDorComm.dll and the named device commands for one fiscal printer connection. Nearly
''' every method returns 0 on success, or passes on the nonzero code from the DLL or device.
''' GetErrorString turns that code into text. The device replies with tab-separated fields.
''' </summary>
Public Class z_Communication

#Region "GalteDor external DLL libraries"

    '! Connects to USB device using serial number.
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function ConnectUSB(ByVal p_atoi As Integer) As Integer
    End Function

    '! Connects to RS232 device using serial COM number, speed and mode.
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function ConnectRS232(ByVal p_comPortNumber As Integer, ByVal p_comPortSpeed As Integer, ByVal p_comPortMode As Byte) As Integer
    End Function

    '! Connects to TCP device using IP address and port.
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function ConnectTCP(ByVal p_ipAddressAndPort As String) As Integer
    End Function

    '! Disconnects selected device
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi)> _
    Private Shared Function Disconnect(ByVal p_communicationHandle As Integer) As Integer
    End Function

    '! Gets last comunication error code from selected device
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi)> _
    Private Shared Function GetLastComError(ByVal p_communicationHandle As Integer) As Integer
    End Function

    '! Sets configuration value
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function SetConfigValue(ByVal p_communicationHandle As Integer, ByVal p_configValueName As String, ByVal p_configValue As String) As Integer
    End Function

    '! Gets configuration value
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function GetConfigValue(ByVal p_communicationHandle As Integer, ByVal p_configValueName As String, ByVal p_configValue As StringBuilder, ByVal p_configValueLen As Integer) As Integer
    End Function

    '! Sends selected command
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function SendCommand(ByVal p_communicationHandle As Integer, ByVal p_commandName As String, ByVal p_commandParams As String) As Integer
    End Function

    '! Gets the text of the last command response
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function GetLastCommandResponse(ByVal p_communicationHandle As Integer, ByVal p_responseData As StringBuilder, ByVal p_responseDataLen As Integer) As Integer
    End Function

    '! Gets the text of the last sended command
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function GetLastCommandName(ByVal p_communicationHandle As Integer, ByVal p_commandName As String, ByVal p_commandNameLen As Integer) As Integer
    End Function

    '! Gets the text of the request head for the selected command name
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function GetCommandReqHead(ByVal p_commandName As String, ByVal p_requestHead As String, ByVal p_requestHeadLen As Integer) As Integer
    End Function

    '! Gets the text of the response head for the selected command name
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function GetCommandRspHead(ByVal p_commandName As String, ByVal p_responseHead As String, ByVal p_responseHeadLen As Integer) As Integer
    End Function

    '! Gets the text of the error code
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function GetErrorText(ByVal p_errorCode As Integer, ByVal p_errorText As String, ByVal p_errorTextLen As Integer) As Integer
    End Function

    '! Gets the text of the command name for the selected error code
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function GetErrorName(ByVal p_errorCode As Integer, ByVal p_errorName As String, ByVal p_errorNameLen As Integer) As Integer
    End Function

    '! Aborts the selected command
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi)> _
    Private Shared Function Abort(ByVal p_communicationHandle As Integer) As Integer
    End Function

    '! Prints a text logo
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function SendTextLogo(ByVal p_communicationHandle As Integer, ByVal p_logoId As Integer, ByVal p_line1 As String, ByVal p_line2 As String, ByVal p_line3 As String, ByVal p_line4 As String, ByVal p_line5 As String, _
                                         ByVal p_line6 As String, ByVal p_line7 As String, ByVal p_line8 As String, ByVal p_line9 As String) As Integer
    End Function

    '! Sets the VAT table
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function SetVatTable(ByVal p_communicationHandle As Integer, ByVal p_vatA As Integer, ByVal p_vatB As Integer, ByVal p_vatC As Integer, ByVal p_vatD As Integer, ByVal p_vatE As Integer, ByVal p_vatF As Integer, ByVal p_vatG As Integer) As Integer
    End Function

    '! Begins a sale receipt
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function BeginSaleReceipt(ByVal p_communicationHandle As Integer, ByVal p_transactionId As String) As Integer
    End Function

    '! Begins a refund receipt
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function BeginRefundReceipt(ByVal p_communicationHandle As Integer, ByVal p_transactionId As String) As Integer
    End Function

    '! Begins a cash in receipt
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function BeginCashInReceipt(ByVal p_communicationHandle As Integer, ByVal p_transactionId As String) As Integer
    End Function

    '! Begins a simple invoice
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function BeginSimpleInvoice(ByVal p_communicationHandle As Integer, ByVal p_transactionId As String) As Integer
    End Function

    '! Ends a fiscal receipt
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function EndFiscalReceipt(ByVal p_communicationHandle As Integer, <MarshalAs(UnmanagedType.U1)> ByVal p_separation As Boolean) As Integer
    End Function

    '! Sale/refund/cash in/cash out item
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function SaleItemTxt(ByVal p_communicationHandle As Integer, ByVal p_type As Integer, ByVal p_itemName As String, ByVal p_price As String, ByVal p_quantity As String, ByVal p_vatId As Integer, ByVal p_unitPrice As String, _
                                        ByVal p_unitName As String, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
    End Function

    '! Sale/refund/cash in/cash out item
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function SaleItemNum(ByVal p_communicationHandle As Integer, ByVal p_type As Integer, ByVal p_itemName As String, ByVal p_price As Integer, ByVal p_quantity As Integer, ByVal p_vatId As Integer, ByVal p_unitPrice As Integer, _
                                        ByVal p_unitName As String, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
    End Function

    '! Percentage or value adjustment/increace/decreace for item
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function ItemAdjustTxt(ByVal p_communicationHandle As Integer, ByVal p_type As Integer, ByVal p_description As String, ByVal p_value As String, ByVal p_vatId As Integer, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
    End Function

    '! Percentage or value adjustment/increace/decreace for item
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function ItemAdjustNum(ByVal p_communicationHandle As Integer, ByVal p_type As Integer, ByVal p_description As String, ByVal p_value As Integer, ByVal p_vatId As Integer, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
    End Function


    '! Sale/refund pack item with adjustments
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function PackAdjustTxt(ByVal p_communicationHandle As Integer, ByVal p_type As Integer, ByVal p_itemName As String, ByVal p_price As String, ByVal p_quantity As String, ByVal p_vatId As String, ByVal p_unitPrice As String, _
                                          ByVal p_adjustFlag1 As String, ByVal p_adjustFlag2 As String, ByVal p_adjustFlag3 As String, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
    End Function

    '! Sale/refund pack item with adjustments
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function PackAdjustNum(ByVal p_communicationHandle As Integer, ByVal p_type As Integer, ByVal p_itemName As String, ByVal p_price As Integer, ByVal p_quantity As Integer, ByVal p_vatId As Integer, ByVal p_unitPrice As Integer, _
                                          ByVal p_adjustFlag1 As Integer, ByVal p_adjustFlag2 As Integer, ByVal p_adjustFlag3 As Integer, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
    End Function

    '! Prints subtotals from receipt
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function PrintSubtotalTxt(ByVal p_communicationHandle As Integer, ByVal p_amount As String, ByVal p_posLine As String) As Integer
    End Function

    '! Prints subtotals from receipt
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function PrintSubtotalNum(ByVal p_communicationHandle As Integer, ByVal p_amount As Integer, ByVal p_posLine As String) As Integer
    End Function

    '! Prints payments from receipt
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function PaymentTxt(ByVal p_communicationHandle As Integer, ByVal p_totalValue As String, ByVal p_paymentValue As String, ByVal p_paymentTyp As String, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
    End Function

    '! Prints payments from receipt
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function PaymentNum(ByVal p_communicationHandle As Integer, ByVal p_totalValue As Integer, ByVal p_paymentValue As Integer, ByVal p_paymentTyp As String, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
    End Function

    '! Begins printing of message in line 1 or line 2
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function PrintRecMessage(ByVal p_communicationHandle As Integer, ByVal p_msgType As Integer, ByVal p_message As String) As Integer
    End Function

    '! Starts printing of non fiscal text
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi)> _
    Private Shared Function BeginNonFiscal(ByVal p_communicationHandle As Integer) As Integer
    End Function

    '! Ends printing of non fiscal text
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi)> _
    Private Shared Function EndNonFiscal(ByVal p_communicationHandle As Integer, ByVal p_separation As Boolean) As Integer
    End Function

    '! Begins training receipt
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi)> _
    Private Shared Function BeginTraining(ByVal p_communicationHandle As Integer) As Integer
    End Function

    '! Ends training receipt
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi)> _
    Private Shared Function EndTraining(ByVal p_communicationHandle As Integer) As Integer
    End Function

    '! Prints a text line
    <DllImport("GalteDorComm.dll", CallingConvention:=CallingConvention.Winapi, CharSet:=CharSet.Ansi)> _
    Private Shared Function PrintNormal(ByVal p_communicationHandle As Integer, ByVal p_text As String) As Integer
    End Function

#End Region

#Region "Local constants and variables"
    'Licence
    Private m_islicenceValid As Boolean = False

    'Communication
    Private m_communicationHandle As Integer = 0
    ''' <summary>
    ''' Set True only after a connect call returns a nonzero handle, and cleared by Initialize and
    ''' Close. Close calls Disconnect only while it is True.
    ''' </summary>
    Private m_isReady As Boolean = False
    ''' <summary>
    ''' Chooses the link in Open: True connects over RS232, False over USB. It is set only by
    ''' Initialize, so it defaults to False, which means USB.
    ''' </summary>
    Private m_serialPortCommunication As Boolean
    ''' <summary>
    ''' Passed as the port number to ConnectRS232, and as the single argument to ConnectUSB, so on
    ''' the USB path it carries whatever value the library uses to pick the device.
    ''' </summary>
    Private m_skComPortNumber As Integer = 0
    ''' <summary>
    ''' Passed only to ConnectRS232; the USB connect call takes no speed.
    ''' </summary>
    Private m_skComPortSpeed As Integer

    'Settings
    Private m_deviceFirmware As String
    ''' <summary>
    ''' Filled by ReadProtocolVersion from the second reply field. Open does not call that method,
    ''' so the value stays Nothing until a caller runs it.
    ''' </summary>
    Private m_deviceProtocolVersion As String
    ''' <summary>
    ''' Replaced by GetPFMSerialNumber during Open and empty until then, so deviceSerialNumber
    ''' returns an empty string, not Nothing, before a connection.
    ''' </summary>
    Private m_deviceSerialNumber As String = String.Empty
    ''' <summary>
    ''' Set by GetPFMProductModelDescription during Open and Nothing before that.
    ''' </summary>
    Private m_deviceProductModelDescription As String
    ''' <summary>
    ''' Last state code read by GetFiscalPrinterState. Open branches on it right after connecting,
    ''' and GetFiscalPrinterStateDescription turns it into text. Open treats 1 as the state that
    ''' needs no action.
    ''' </summary>
    Private m_deviceStateNumber As Integer
    ''' <summary>
    ''' True only when the last GetFiscalState reply carried 2 in its second field; any failure of
    ''' that method leaves it False.
    ''' </summary>
    Private m_deviceFiscalState As Boolean
    ''' <summary>
    ''' Set by ReadPaymentsRegistration. When True, Payment sends payment type numbers and
    ''' GetPaymentNum searches paymentsName. When False, Payment sends the description text instead
    ''' and GetPaymentNum returns 0.
    ''' </summary>
    Private m_paymentsRegistration As Boolean
    ''' <summary>
    ''' Count of payment names read by GetPaymentsType. It bounds both the fill loop and the
    ''' GetPaymentNum search.
    ''' </summary>
    Private m_paymentsNum As Integer
    ''' <summary>
    ''' Holds 21 entries, 0 to 20. GetPaymentsType fills entries 1 to m_paymentsNum and leaves entry
    ''' 0 alone, so a device count above 20 throws IndexOutOfRangeException during the fill. Because
    ''' the array is public, callers can change the names that GetPaymentNum matches against.
    ''' </summary>
    Public paymentsName(20) As String
    ''' <summary>
    ''' Records the kind of receipt in progress: 1 after BeginSaleReceipt, 3 after
    ''' BeginSimpleInvoice, and 2 after SaleItem with type 3. Payment sends SetChangeType only when
    ''' it is 2. Ending a receipt does not reset it, so the last value carries into the next receipt
    ''' until one of those methods assigns it again.
    ''' </summary>
    Private m_operationType As Integer
    ''' <summary>
    ''' Sent with SetCashier at the end of Open when not empty. Set the cashierName property before
    ''' Open for the name to reach the device on connect.
    ''' </summary>
    Private m_cashierName As String = String.Empty
    ''' <summary>
    ''' Bin journal size and free space, filled by GetBinJournalInfo from the second field of two
    ''' FMInfo replies. Both stay 0 until that method runs.
    ''' </summary>
    Private m_binSize As Integer
    Private m_binFreeSpace As Integer
    ''' <summary>
    ''' Txt journal size and free space, filled by GetTxtJournalInfo in the same way as the bin
    ''' pair.
    ''' </summary>
    Private m_txtSize As Integer
    Private m_txtFreeSpace As Integer

    'Day
    Private m_dayIsOpen As Boolean = False
    ''' <summary>
    ''' Copied from GetDailyBalanceRequired only inside Close. The dailyBalanceIsRequired property
    ''' therefore shows the device answer at the last Close, not a live value.
    ''' </summary>
    Dim m_dailyBalanceIsRequired As Boolean = False
    Dim m_backupCardIsReady As Boolean = False

#End Region

#Region "Local property translation"
    ''' <summary>
    ''' A plain stored flag. CheckFiscalLicence reports its result through a ByRef argument and does
    ''' not write this value, so callers must copy the result here themselves.
    ''' </summary>
    Public Property isLicenceValid As Boolean
        Get
            Return m_islicenceValid
        End Get

        Set(ByVal value As Boolean)
            m_islicenceValid = value
        End Set
    End Property

    ''' <summary>
    ''' Zero means no connection. Initialize and Close set it to 0, and Open leaves it 0 when the
    ''' connect call fails.
    ''' </summary>
    Public ReadOnly Property communicationHandle As Integer
        Get
            Return m_communicationHandle
        End Get
    End Property

    Public ReadOnly Property isReady As Boolean
        Get
            Return m_isReady
        End Get
    End Property

    Public ReadOnly Property serialPortCommunication As Boolean
        Get
            Return m_serialPortCommunication
        End Get
    End Property

    Public ReadOnly Property deviceFirmware As String
        Get
            Return m_deviceFirmware
        End Get
    End Property

    Public ReadOnly Property deviceProtocolVersion As String
        Get
            Return m_deviceProtocolVersion
        End Get
    End Property

    Public ReadOnly Property deviceSerialNumber As String
        Get
            Return m_deviceSerialNumber
        End Get
    End Property


    Public ReadOnly Property deviceProductModelDescription As String
        Get
            Return m_deviceProductModelDescription
        End Get
    End Property

    Public ReadOnly Property deviceStateNumber As Integer
        Get
            Return m_deviceStateNumber
        End Get
    End Property

    Public ReadOnly Property deviceFiscalState As Boolean
        Get
            Return m_deviceFiscalState
        End Get
    End Property

    Public ReadOnly Property paymentsRegistration As Boolean
        Get
            Return m_paymentsRegistration
        End Get
    End Property

    Public ReadOnly Property paymentsNum As Integer
        Get
            Return (m_paymentsNum)
        End Get
    End Property

    Public Property cashierName As String
        Get
            Return (m_cashierName)
        End Get

        Set(ByVal value As String)
            m_cashierName = value
        End Set
    End Property

    Public ReadOnly Property binFreeSpace As Integer
        Get
            Return m_binFreeSpace
        End Get
    End Property

    Public ReadOnly Property binSize As Integer
        Get
            Return m_binSize
        End Get
    End Property

    Public ReadOnly Property txtFreeSpace As Integer
        Get
            Return m_txtFreeSpace
        End Get
    End Property

    Public ReadOnly Property txtSize As Integer
        Get
            Return (m_txtSize)
        End Get
    End Property

    ''' <summary>
    ''' Updated by GetDailyBalanceRequired, which Close also calls. It stays False until one of them
    ''' has read a DAYOPENED reply of "1".
    ''' </summary>
    Public ReadOnly Property dayOpened As Boolean
        Get
            Return m_dayIsOpen
        End Get
    End Property

    Public ReadOnly Property dailyBalanceIsRequired As Boolean
        Get
            Return m_dailyBalanceIsRequired
        End Get
    End Property


    Public ReadOnly Property backupCardIsReady As Boolean
        Get
            Return m_backupCardIsReady
        End Get
    End Property

#End Region

#Region "Costructors"
    ''' <summary>
    ''' Does nothing. Initialize must run before Open to choose the link and port; otherwise Open
    ''' connects over USB with port number 0, since both fields keep their defaults.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Only chains to the base finalizer and never disconnects, so Close is the only place the
    ''' device handle is released.
    ''' </summary>
    Protected Overrides Sub Finalize()
        MyBase.Finalize()
    End Sub
#End Region

    ''' <summary>
    ''' Wraps the ByRef Sub GetFiscalPrinterError as a function. The result is never Nothing,
    ''' because every branch there assigns text and code 0 keeps the empty string.
    ''' </summary>
    Public Function GetErrorString(ByVal p_errorCode As Integer) As String
        Dim errorDescription As String = String.Empty

        Call GetFiscalPrinterError(p_errorCode, errorDescription)

        Return errorDescription
    End Function

#Region "Communication and initialization methods"
    Public Function Initialize(ByVal p_serialPortCommunication As Boolean, _
                               ByVal p_comPortNumber As Integer, _
                               ByVal p_comPortSpeed As Integer) As Integer
        ' Clears the handle without calling Disconnect, so call Close first when a connection is
        ' already open. Nothing is checked or sent to the device here, and the method always
        ' returns 0.
        m_communicationHandle = 0
        m_isReady = False

        m_serialPortCommunication = p_serialPortCommunication

        m_skComPortNumber = p_comPortNumber
        m_skComPortSpeed = p_comPortSpeed

        Return 0
    End Function

    Public Function Open() As Integer
        ' Both links use a zero handle as the failure signal. GetLastComError is then asked with
        ' handle 0, since no valid handle exists yet, and its code is returned with m_isReady
        ' still False.
        If (m_serialPortCommunication = True) Then
            m_communicationHandle = ConnectRS232(m_skComPortNumber, m_skComPortSpeed, 2)
            If (m_communicationHandle = 0) Then
                Return GetLastComError(0)
            End If

            m_isReady = True
        Else
            m_communicationHandle = ConnectUSB(m_skComPortNumber)
            If (m_communicationHandle = 0) Then
                Return GetLastComError(0)
            End If

            m_isReady = True
        End If

        Dim returnValue As Integer

        ' From here on the connection is open. Every early return below leaves it open with
        ' m_isReady True, so a caller that gets a nonzero code from Open still needs Close to
        ' release the handle.
        returnValue = GetFiscalPrinterState()
        If returnValue <> 0 Then Return returnValue

        ' States 2 to 5 show a message box, send AbortCommand and read the state again. A second
        ' message box reports whether the state became 1, but Open continues either way. State 8
        ' aborts without a message. States 6, 7 and any other value change nothing. Each message
        ' box blocks the caller until it is dismissed.
        Select Case m_deviceStateNumber
            Case 1 'No error, no aborting is needed.
            Case 2, 3, 4, 5
                MessageBox.Show("Ирнэ тайлан илгээнэ үү." & "Extended network time: " & m_deviceStateNumber & "-" & GetFiscalPrinterStateDescription(m_deviceStateNumber) & ".", "Sundry Analytic Report", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                returnValue = AbortCommand()
                If returnValue <> 0 Then Return returnValue

                returnValue = GetFiscalPrinterState()
                If returnValue <> 0 Then Return returnValue

                If m_deviceStateNumber = 1 Then
                    MessageBox.Show("Ирнэ тайлан амжилттай илгээгдлээ.", "HELLO", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Else
                    MessageBox.Show("Extended network time: " & m_deviceStateNumber & "-" & GetFiscalPrinterStateDescription(m_deviceStateNumber) & ".", "Sundry Analytic Report", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                End If
            Case 6 'Tax period ends
            Case 7 'Layer error
            Case 8 'Reset printer; abort commands to normal state
                returnValue = AbortCommand()
                If returnValue <> 0 Then Return returnValue
            Case Else
        End Select

        ' Must run before Payment or GetPaymentNum are used, since it sets m_paymentsRegistration
        ' and, when registration is on, loads paymentsName.
        returnValue = ReadPaymentsRegistration()
        If returnValue <> 0 Then Return returnValue

        ' The empty branch discards every nonzero code from DailyBalanceEnd, not only one kind,
        ' and Open goes on to the next step.
        returnValue = DailyBalanceEnd()
        If returnValue <> 0 Then
            'if error is Open Day command not issued error then ignore
        End If

        ' Model and serial number are read only here. The matching properties stay Nothing or
        ' empty until Open has reached this point.
        returnValue = GetPFMProductModelDescription()
        If returnValue <> 0 Then Return returnValue

        returnValue = GetPFMSerialNumber()
        If returnValue <> 0 Then Return returnValue


        ' A failed SetCashier makes Open return that code even though the device is connected and
        ' every earlier step has succeeded.
        If m_cashierName.Length > 0 Then
            returnValue = SetCashier(m_cashierName)
            If returnValue <> 0 Then Return returnValue
        End If

        Return (0)
    End Function

    Public Function Close() As Integer
        Dim result As Integer
        Dim dailyBalanceIsRequiredValue As Boolean

        ' The balance flag is read before disconnecting, while the handle is still set. When the
        ' query fails, the previous value of m_dailyBalanceIsRequired is kept and Close goes on.
        result = GetDailyBalanceRequired(dailyBalanceIsRequiredValue)

        If (result = 0) Then
            m_dailyBalanceIsRequired = dailyBalanceIsRequiredValue
        End If

        ' Disconnect runs only after a successful Open. On a nonzero Disconnect code the method
        ' returns at once, with m_isReady already False but before the handle field is cleared, so
        ' communicationHandle still shows the old value.
        If (m_isReady = True) AndAlso (m_communicationHandle <> 0) Then
            result = Disconnect(m_communicationHandle)
            m_isReady = False
            If (result <> 0) Then Return result
        End If

        ' Also reached when nothing was connected, so Close can be called repeatedly and then
        ' simply returns 0.
        m_isReady = False
        m_communicationHandle = 0

        Return (0)
    End Function
#End Region

#Region "Bank communication methods"
    Public Function SendCommand(ByVal p_commandName As String, ByVal p_commandParams As String, ByRef p_returnedData As String) As Integer
        ' The reply is reset first, so on any error the caller gets an empty string rather than an
        ' earlier reply.
        p_returnedData = String.Empty

        Dim result As Integer

        ' With an Integer first argument, this call resolves to the GalteDorComm.dll import, not
        ' to this three-argument overload.
        result = SendCommand(m_communicationHandle, p_commandName, p_commandParams)
        If result <> 0 Then Return result

        ' A new 2048-character buffer is made on each call, and its Capacity is passed as the most
        ' text the library may write.
        Dim returnedBuffer As New StringBuilder(2048)

        result = GetLastCommandResponse(m_communicationHandle, returnedBuffer, returnedBuffer.Capacity)
        ' Only negative codes count as failure here, unlike the send step, where any nonzero code
        ' does. A positive value from GetLastCommandResponse is treated as success and the buffer
        ' text is returned.
        If result < 0 Then Return result

        ' Callers split this text on tabs and mostly take field 0 or 1. When a reply is short or
        ' malformed, Integer.Parse or an out-of-range index throws an exception rather than
        ' returning an error code.
        p_returnedData = returnedBuffer.ToString

        Return (0)
    End Function

    Public Function CashIn(ByVal p_transactionId As String, ByVal p_mnozstvo As Decimal, ByVal p_popis As String) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Runs four steps on one receipt: begin, with the payment type text and the transaction id
        ' in the parameter; send the amount; print an optional message; then print a subtotal. The
        ' receipt is not ended here. For example, an amount of 150 is sent as "150.00".
        result = SendCommand("BeginCashInReceipt", "/chtyp/Debit Card/" & p_transactionId, returnedData)
        If result <> 0 Then Return result

        result = SendCommand("CashInPluTxt", FormatDecimalToString(p_mnozstvo), returnedData)

        If result <> 0 Then Return result

        If Not String.IsNullOrEmpty(p_popis) Then
            ' The description prints as message type 2. A failure here is discarded, so the
            ' subtotal step still runs.
            result = PrintRecMessage(2, p_popis)
            If result <> 0 Then
            End If
        End If

        ' The subtotal step sends the fixed parameter "1", and its code is what the method returns
        ' on failure.
        result = SendCommand("PrintSubtotalTxt", "1", returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function

    Public Function CashOut(ByVal p_transactionId As String, ByVal p_mnozstvo As Decimal, ByVal p_popis As String) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Follows the same four-step sequence as CashIn with the same command names. Only the text
        ' in the begin parameter differs.
        result = SendCommand("BeginCashInReceipt", "/chtyp/Credit Card/" & p_transactionId, returnedData)
        If result <> 0 Then Return result


        result = SendCommand("CashInPluTxt", FormatDecimalToString(p_mnozstvo), returnedData)
        If result <> 0 Then Return result

        If Not String.IsNullOrEmpty(p_popis) Then
            result = PrintRecMessage(2, p_popis)
            If result <> 0 Then
            End If
        End If

        result = SendCommand("PrintSubtotalTxt", "1", returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function

    Public Function BeginSaleReceipt(ByVal p_transactionId As String) As Integer
        Dim result As Integer

        ' Two arguments with an Integer first bind to the native import, so this is not a
        ' recursive call. The operation type is recorded only after the device accepts the begin.
        result = BeginSaleReceipt(m_communicationHandle, p_transactionId)

        If result <> 0 Then Return result

        m_operationType = 1
        Return (0)
    End Function

    Public Function BeginSimpleInvoice(ByVal p_transactionId As String) As Integer
        Dim result As Integer

        ' Binds to the native import in the same way as BeginSaleReceipt. On success it marks the
        ' operation type as 3.
        result = BeginSimpleInvoice(m_communicationHandle, p_transactionId)

        If result <> 0 Then Return result

        m_operationType = 3
        Return 0
    End Function

    Public Function SaleItem(ByVal p_type As Integer, _
                             ByVal p_itemName As String, _
                             ByVal p_price As Decimal, ByVal p_quantity As Decimal, ByVal p_vatId As Integer, ByVal p_unitPrice As Decimal, ByVal p_unitName As String, _
                             ByVal p_preLine As String, _
                             ByVal p_posLine As String) As Integer

        Dim result As Integer

        ' Price, quantity and unit price are sent as integers in thousandths, truncated toward
        ' zero. Price 1.99 and quantity 2.5 become 1990 and 2500, and 0.0005 becomes 0. Values
        ' above 2,147,483.647 overflow CInt and throw OverflowException.
        result = SaleItemNum(m_communicationHandle, p_type, p_itemName, FormatDecimalToInt(p_price, 3), FormatDecimalToInt(p_quantity, 3), p_vatId, FormatDecimalToInt(p_unitPrice, 3), p_unitName, p_preLine, p_posLine)
        If result <> 0 Then Return result

        ' Only type 3 changes the operation type, to 2, which makes a later Payment send
        ' SetChangeType. Other types leave whatever value an earlier begin set.
        If p_type = 3 Then
            m_operationType = 2 'cash in
        End If

        Return 0
    End Function
    Public Function ItemAdjust(ByVal p_type As Integer, ByVal p_description As String, ByVal p_value As Decimal, ByVal p_vatId As Integer, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
        Dim result As Integer

        ' The value is scaled to thousandths and truncated like item prices, so an adjustment of
        ' 10.5 is sent as 10500.
        result = ItemAdjustNum(m_communicationHandle, p_type, p_description, FormatDecimalToInt(p_value, 3), p_vatId, p_preLine, p_posLine)

        If result <> 0 Then Return result

        Return 0
    End Function

    Public Function PrintSubtotal(ByVal p_amount As Decimal, ByVal p_posLine As String) As Integer
        Dim result As Integer

        ' The amount is sent in thousandths and truncated, so 99.9999 is sent as 99999.
        result = PrintSubtotalNum(m_communicationHandle, FormatDecimalToInt(p_amount, 3), p_posLine)

        If result <> 0 Then Return result

        Return (0)
    End Function

    Public Function Payment(ByVal p_totalValue As Decimal, ByVal p_paymentValue As Decimal, ByVal p_paymentTyp As Integer, ByVal p_paymentDescription As String, ByVal p_preLine As String, ByVal p_posLine As String) As Integer
        Dim result As Integer
        Dim typeValue As String

        ' With registration on, the type number is sent as text, so 3 becomes "3" and the
        ' description is ignored. With registration off, the description text is sent in its place
        ' and the number is not used.
        If (m_paymentsRegistration = True) Then
            typeValue = p_paymentTyp.ToString
        Else
            typeValue = p_paymentDescription
        End If

        ' SetChangeType is sent before the payment only after a SaleItem of type 3, and only while
        ' registration is on. A failure there stops the payment from being sent.
        If (m_operationType = 2 AndAlso m_paymentsRegistration = True) Then
            result = SetChangeType(p_paymentTyp)
            If result <> 0 Then Return result
        End If

        ' A total of 25.5 and a payment of 30 are sent as 25500 and 30000.
        result = PaymentNum(m_communicationHandle, FormatDecimalToInt(p_totalValue, 3), FormatDecimalToInt(p_paymentValue, 3), typeValue, p_preLine, p_posLine)
        If result <> 0 Then Return result

        Return 0
    End Function

    '! Prints a message in line 1 or line 2.
    Public Function PrintRecMessage(ByVal p_msgType As Integer, ByVal p_message As String) As Integer
        Dim result As Integer

        ' Three arguments with an Integer first bind to the native import, not to this
        ' two-argument method. CashIn and CashOut call this wrapper with message type 2.
        result = PrintRecMessage(m_communicationHandle, p_msgType, p_message)
        If result <> 0 Then Return result

        Return (0)
    End Function

#Region "Print duplicate and PrintVoid"
    Public Function PrintDuplicateReceipt() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Sends PrintDuplicateLast with no parameters. The reply text is not used.
        result = SendCommand("PrintDuplicateLast", String.Empty, returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function

    Public Function VoidReceipt() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        result = SendCommand("VoidReceipt", String.Empty, returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function
#End Region

    Public Function EndFiscalReceipt(ByVal p_separation As Boolean) As Integer
        Dim result As Integer

        ' Binds to the native import, which marshals p_separation as a single byte.
        result = EndFiscalReceipt(m_communicationHandle, p_separation)

        If result <> 0 Then Return result

        Return (0)
    End Function

    Public Function BeginNonFiscal() As Integer
        Dim result As Integer
        ' This wrapper and the two after it pass the stored handle to the native function of the
        ' same name and return its code unchanged.
        result = BeginNonFiscal(m_communicationHandle)
        If result <> 0 Then Return result
        Return (0)
    End Function

    Public Function PrintNormal(ByVal p_text As String) As Integer
        Dim result As Integer
        result = PrintNormal(m_communicationHandle, p_text)
        If result <> 0 Then Return result
        Return (0)
    End Function


    Public Function EndNonFiscal(ByVal p_separation As Boolean) As Integer
        Dim result As Integer
        result = EndNonFiscal(m_communicationHandle, p_separation)
        If result <> 0 Then Return result

        Return (0)
    End Function

    '! Sends an item command and the returned line numbers
    Friend Function SendItemCommand(ByVal p_type As Integer, ByVal p_code As Integer, ByVal p_text As String, ByVal p_value As Integer) As Integer
        ' Makes two round trips. The item command returns the first and last line numbers, which
        ' are then sent back in SetLineNumbers. When the reply cannot be parsed, -1 is returned
        ' and SetLineNumbers is not sent.
        Dim firstLine As Integer = -1
        Dim lastLine As Integer = -1
        Dim result As Integer

        result = SendItemCommandParsed(p_type, p_code, p_text, p_value, firstLine, lastLine)
        If result <> 0 Then Return result

        result = SendLineNumbers(firstLine, lastLine)
        If result <> 0 Then Return result

        Return 0
    End Function

    '! Sends an item command and reads the returned line numbers
    Friend Function SendItemCommandParsed(ByVal p_type As Integer, ByVal p_code As Integer, ByVal p_text As String, ByVal p_value As Integer, ByRef p_firstLine As Integer, ByRef p_lastLine As Integer) As Integer
        p_firstLine = -1
        p_lastLine = -1
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The parameter is the /line/ prefix followed by tab-joined fields. A p_text of Nothing
        ' throws NullReferenceException at p_text.ToString().
        result = SendCommand("ItemCommand", "/line/" & p_type.ToString() & vbTab & p_code.ToString() & vbTab & p_text.ToString() & vbTab & p_text.ToString() & vbTab & p_value.ToString(), returnedData)
        If result <> 0 Then Return result

        ' A missing second field (IndexOutOfRangeException) or non-numeric text (FormatException)
        ' both return -1. The first value may already be stored in p_firstLine when the second one
        ' fails.
        Try
            p_firstLine = Convert.ToInt32(returnedData.Split(CType(vbTab, Char))(0))
            p_lastLine = Convert.ToInt32(returnedData.Split(CType(vbTab, Char))(1))
        Catch
            Return -1
        End Try

        Return 0
    End Function

    '! Sends line numbers
    Friend Function SendLineNumbers(ByVal p_firstLine As Integer, ByVal p_lastLine As Integer) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The pair is sent as /line/, the first number, a tab and the last number. For example, 3
        ' and 7 give "/line/3", a tab, then "7".
        result = SendCommand("SetLineNumbers", "/line/" & p_firstLine.ToString() & vbTab & p_lastLine.ToString(), returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function

    '! Requests display
    Public Function ClearDisplay(ByVal p_line As Integer) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The line number is the whole parameter string.
        result = SendCommand("ClearDisplay", p_line.ToString(), returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function

    '! Displays a string on Display.
    Public Function DisplayTextAt(ByVal p_line As Integer, ByVal p_column As Integer, ByVal p_string As String) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Line, column and text are joined by tabs, so a tab inside p_string adds an extra field
        ' to the parameter.
        result = SendCommand("DisplayTextAt", p_line.ToString() & vbTab & p_column.ToString() & vbTab & p_string, returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function

    '! Open cash draver
    Public Function CashDraverOpen(ByVal p_draverId As Integer) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The drawer id is sent as its decimal text, with no prefix.
        result = SendCommand("CashDraverOpen", p_draverId.ToString(), returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function

    '! Returns inspection request
    Public Function InspectionRequest_Get(ByRef p_idInspectionRequest As Integer) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The id stays 0 unless the reply parses. A non-numeric first field throws FormatException
        ' instead of returning a code.
        p_idInspectionRequest = 0
        result = SendCommand("InspectionRequestGet", "0", returnedData)
        If result <> 0 Then
            Return result
        End If

        p_idInspectionRequest = Integer.Parse(returnedData.Split(CType(vbTab, Char))(0))

        Return 0
    End Function

    '! Inspection request affirmed
    Public Function InspectionRequest_Affirm(ByVal p_idInspectionRequest As Integer) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The id is sent as bare decimal text. The reply is not read.
        result = SendCommand("InspectionRequestAffirm", p_idInspectionRequest.ToString(), returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function
#End Region

#Region "Headers operations"
    '! Set cashier
    Function SetCashier(ByVal p_cashierName As String) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The name is preceded by a tab, so it sits in the second field with an empty first field.
        result = SendCommand("SetCashier", vbTab & p_cashierName, returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function

    '! Set change type
    Function SetChangeType(ByVal p_paymentNum As Integer) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The number is appended to /paym/ by string concatenation, so type 3 gives "/paym/3".
        result = SendCommand("SetChangeType", "/paym/" & p_paymentNum, returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function

#End Region


#Region "End of day operations"
    '! End of day
    Function EndOfDay(ByVal p_type As String) As Integer
        Dim result As Integer
        Dim command As String = String.Empty
        Dim returnedData As String = String.Empty

        ' Only the exact upper-case letters D and W are accepted. Anything else, including lower
        ' case or Nothing, returns -29001 without contacting the device.
        Select Case p_type
            Case "D"
                command = "EndOfDayReset"
            Case "W"
                command = "EndOfWeekReset"
            Case Else
                Return -29001
        End Select

        result = SendCommand(command, String.Empty, returnedData)
        If result <> 0 Then Return result


        Return 0
    End Function

    '! Print fiscal memory report
    Public Function PrintReport(ByVal p_reportType As Integer, ByVal p_printoutType As Integer, ByVal startPoint As String, ByVal endPoint As String) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The & operator turns the two integers into text and joins them with the two range
        ' strings by tabs. The range strings are passed unchanged, so their format is whatever the
        ' caller supplies.
        result = SendCommand("DepartmentMgt", p_reportType & vbTab & p_printoutType & vbTab & startPoint & vbTab & endPoint, returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function


#End Region

    Public Function IndexTax(ByVal p_taxId As String) As Integer
        Dim result As Integer = 0

        ' Maps seven single Cyrillic letters to 1 through 7. The comparison is exact and binary,
        ' so any other input, including a Latin look-alike letter or Nothing, gives 0.
        Select Case p_taxId
            Case "Л"
                result = 1
            Case "А"
                result = 2
            Case "В"
                result = 3
            Case "Б"
                result = 4
            Case "Г"
                result = 5
            Case "Д"
                result = 6
            Case "Е"
                result = 7
        End Select

        Return result
    End Function

#Region "Info commands"
    Friend Function GetPrinterStateValue(ByRef p_value As Integer) As Integer
        p_value = 0
        Dim returnedData As String = String.Empty
        Dim result As Integer

        ' The four counter readers here differ only in the /CntrNm/ number, 1 to 4, and each
        ' parses the first reply field; GetPrinterFlagCode reads number 5 the same way. A
        ' non-numeric field throws FormatException, and p_value stays 0 on a failed send.
        result = SendCommand("GetCmnCntr", "/CntrNm/1", returnedData)
        If result <> 0 Then Return result

        p_value = Integer.Parse(returnedData.Split(CType(vbTab, Char))(0))

        Return 0
    End Function

    Friend Function GetPrinterModeValue(ByRef p_value As Integer) As Integer
        p_value = 0
        Dim returnedData As String = String.Empty
        Dim result As Integer

        result = SendCommand("GetCmnCntr", "/CntrNm/2", returnedData)
        If result <> 0 Then Return result

        p_value = Integer.Parse(returnedData.Split(CType(vbTab, Char))(0))

        Return 0
    End Function

    Friend Function GetPrinterCounterValue(ByRef p_value As Integer) As Integer
        p_value = 0
        Dim returnedData As String = String.Empty
        Dim result As Integer

        result = SendCommand("GetCmnCntr", "/CntrNm/3", returnedData)
        If result <> 0 Then Return result

        p_value = Integer.Parse(returnedData.Split(CType(vbTab, Char))(0))

        Return 0
    End Function

    Friend Function GetPrinterLimitValue(ByRef p_value As Integer) As Integer
        p_value = 0
        Dim returnedData As String = String.Empty
        Dim result As Integer

        result = SendCommand("GetCmnCntr", "/CntrNm/4", returnedData)
        If result <> 0 Then Return result

        p_value = Integer.Parse(returnedData.Split(CType(vbTab, Char))(0))

        Return 0
    End Function

    Public Function GetPaymentNum(ByVal p_paymentName As String) As Integer
        ' Compares names with the culture-aware, case-sensitive String.Compare against entries 1
        ' to m_paymentsNum and returns the first matching index. No match returns 20, and
        ' registration off returns 0 without searching. For example, with Cash and Card loaded,
        ' "Card" returns 2 and "card" returns 20.
        If (m_paymentsRegistration = True) Then
            For currentPaymentNum As Integer = 1 To m_paymentsNum
                If String.Compare(paymentsName(currentPaymentNum), p_paymentName) = 0 Then Return currentPaymentNum
            Next

            Return (20)
        Else
            Return (0)
        End If
    End Function

    Public Function GetFiscalPrinterStateDescription(ByVal p_stateNumber As Integer) As String
        ' Codes with no case, including 0, give an empty string, which the messages in Open then
        ' show with nothing after the dash.
        Select Case p_stateNumber
            Case -1
                Return "Слой запрос."
            Case -2
                Return "Слой ошибка."
            Case -3
                Return "Инспекция закончена.  ExitInspection используется для выхода из зоны инспекции."
            Case -4
                Return "Инспекция активна.  GetInspectionRequest используется для входа в зону инспекции."
            Case 1
                Return "Соеденение установлено. Можно начать работать с фискальным устройством."
            Case 2
                Return "Плохо! Фискальная память заполнена."
            Case 3
                Return "Fiscal memory full. Zero day file full. Report can not be printed. Paper roll empty."
            Case 4
                Return "Нет связи."
            Case 5
                Return "Плохо! Нет бумаги."
            Case 6
                Return "Фискальная память заполнена."
            Case 7
                Return "Нельзя распечатать отчет.  Пытаетесь сделать вторую Z-ленту."
            Case 8
                Return "Дата прошла за установленный интервал."
            Case Else
                Return (String.Empty)
        End Select
    End Function
#End Region


#Region "Set params commands"
    '! Reset printer
    Public Function ResetPrinter() As Integer
        ' Behaves the same as the private AbortCommand: the abort is sent, then DailyBalanceEnd,
        ' whose result is not checked.
        Return AbortCommand()
    End Function

    Public Function SetDateTime(ByVal p_dateTime As DateTime) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The layout is day, month, four-digit year, hour and minute with no separators, 12
        ' characters in all, the same as GetDateTime reads. Seconds are not sent.
        ' The year is not padded, so only four-digit years keep the length at 12.
        result = SendCommand("SetDateTime", p_dateTime.Day.ToString("00") & p_dateTime.Month.ToString("00") & p_dateTime.Year.ToString & p_dateTime.Hour.ToString("00") & p_dateTime.Minute.ToString("00"), returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function

    '! Get date/time
    Public Function GetDateTime(ByVal p_dateType As Byte, ByRef p_dateTime As DateTime) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty


        ' Now is stored first, so a failed send leaves the current local time in p_dateTime. A
        ' failed parse instead leaves DateTime.MinValue there, because TryParseExact writes that
        ' value on failure.
        p_dateTime = DateTime.Now
        ' The type byte is sent as plain decimal text. GetDailyBalanceRequired sends its date
        ' requests with a /type/ prefix instead.
        result = SendCommand("GetDateTime", p_dateType.ToString(), returnedData)
        If result <> 0 Then Return result

        ' The device answers in the second tab field. The first 12 characters are read as
        ' day, month, four-digit year, hour and minute. If that text does not match, the
        ' method returns -1. Substring throws when the field is shorter than 12 characters,
        ' and the index throws when there is no tab.
        If Not DateTime.TryParseExact(returnedData.Split(CType(vbTab, Char))(1).Substring(0, 12), "ddMMyyyyHHmm", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, p_dateTime) Then Return -1

        Return 0
    End Function
    '!GET LINK TRANSFER TIME
    Public Function GetLinkTransferTime(ByRef p_linkTransferTime As String) As Integer
        p_linkTransferTime = String.Empty
        Dim result As Integer
        Dim returnedBuffer As New StringBuilder(2048)
        ' Reads a library setting rather than sending a device command, and passes handle 0
        ' instead of the stored handle. Only a negative result is an error; zero or positive
        ' returns 0 with the buffer text.
        result = GetConfigValue(0, "LinkTransferTime", returnedBuffer, returnedBuffer.Capacity)
        If result < 0 Then Return result

        p_linkTransferTime = returnedBuffer.ToString

        Return 0
    End Function

    '! SET LINK TRANSFER TIME 
    Public Function SetLinkTransferTime(ByVal p_linkTransferTime As String) As Integer
        Dim result As Integer
        ' Uses the same handle 0 and negative-only failure rule as the getter. The value text is
        ' passed unchanged.
        result = SetConfigValue(0, "LinkTransferTime", p_linkTransferTime)
        If result < 0 Then Return result
        Return 0
    End Function

    Public Function GetExtendResponseTime(ByRef p_extendResponseTime As String) As Integer
        p_extendResponseTime = String.Empty
        Dim result As Integer
        Dim returnedBuffer As New StringBuilder(2048)
        ' The setting name is spelled ExtendResponceTime here and in the setter. Both must keep
        ' that exact text to address the same value.
        result = GetConfigValue(0, "ExtendResponceTime", returnedBuffer, returnedBuffer.Capacity)
        If result < 0 Then Return result

        p_extendResponseTime = returnedBuffer.ToString

        Return 0
    End Function

    Public Function SetExtendResponseTime(ByVal p_extendResponseTime As String) As Integer
        Dim result As Integer
        result = SetConfigValue(0, "ExtendResponceTime", p_extendResponseTime)
        If result < 0 Then Return result

        Return 0
    End Function
#End Region

#Region "Journals"
    '! Get Bin journal info
    Public Function GetBinJournalInfo() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Record number 1 gives the free space and 0 gives the size, each from the second field.
        ' Free space is stored before the size request, so a failed second request leaves a new
        ' free space next to an old size.
        result = SendCommand("FMInfo", "/RcrdNm/1", returnedData)
        If result <> 0 Then Return result
        m_binFreeSpace = Integer.Parse(returnedData.Split(CType(vbTab, Char))(1))

        result = SendCommand("FMInfo", "/RcrdNm/0", returnedData)
        If result <> 0 Then Return result
        m_binSize = Integer.Parse(returnedData.Split(CType(vbTab, Char))(1))

        Return (0)
    End Function

    '! Get Txt journal info
    Public Function GetTxtJournalInfo() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Follows the same pattern, with record number 3 for free space and 2 for size.
        result = SendCommand("FMInfo", "/RcrdNm/3", returnedData)
        If result <> 0 Then Return result
        m_txtFreeSpace = Integer.Parse(returnedData.Split(CType(vbTab, Char))(1))

        result = SendCommand("FMInfo", "/RcrdNm/2", returnedData)
        If result <> 0 Then Return result
        m_txtSize = Integer.Parse(returnedData.Split(CType(vbTab, Char))(1))

        Return (0)
    End Function

    '! Export Bin journal
    Public Function ExportBinJournal() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Both exports send BinManagement and differ only in the /jtyp/ value. The reply is not
        ' read, so the code is all the caller gets.
        result = SendCommand("BinManagement", "/jtyp/Report_Daily", returnedData)
        If result <> 0 Then Return result

        Return (0)
    End Function

    '! Clear Bin journal
    Public Function ClearBinJournal() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Both clear methods send ClearBin: /ftyp/FISCALSTATE here, and the bare "1" for the txt
        ' journal.
        result = SendCommand("ClearBin", "/ftyp/FISCALSTATE", returnedData)
        If result <> 0 Then Return result

        Return (0)
    End Function

    '! Export Txt journal
    Public Function ExportTxtJournal() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        result = SendCommand("BinManagement", "/jtyp/Report_Jrnl", returnedData)
        If result <> 0 Then Return result

        Return (0)
    End Function

    '! Clear Txt journal
    Public Function ClearTxtJournal() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        result = SendCommand("ClearBin", "1", returnedData)
        If result <> 0 Then Return result

        Return (0)
    End Function

    '! Get one journal line
    Friend Function ReadJournalLine(ByVal p_journalType As Integer, ByVal p_lineNum As Integer, ByRef p_recordText As String) As Integer
        p_recordText = String.Empty
        Dim returnedData As String = String.Empty
        Dim result As Integer

        ' Journal type and line number are tab-joined. A CRLF is appended so that lines joined by
        ' GetBinJournalFile_OneRecord become separate lines of the exported file.
        result = SendCommand("ReadTxtFile", p_journalType.ToString() & vbTab & p_lineNum.ToString(), returnedData)
        If result <> 0 Then Return result

        p_recordText = returnedData & vbCrLf

        Return (0)
    End Function

    '! Get journal info
    Public Function GetJournalStorageInfo(ByVal p_journalType As Integer, ByRef p_businessDayCount As Integer, ByRef p_journalLineCount As Integer) As Integer
        p_businessDayCount = 0
        p_journalLineCount = 0

        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Field 0 is the day count and field 1 the line count. GetCompletJournal loops over the
        ' first and passes the second on.
        result = SendCommand("JournalStorageInfo", p_journalType.ToString(), returnedData)
        If result <> 0 Then Return result

        p_businessDayCount = Integer.Parse(returnedData.Split(CType(vbTab, Char))(0))
        p_journalLineCount = Integer.Parse(returnedData.Split(CType(vbTab, Char))(1))

        Return 0
    End Function

    Private Function GetJournalFileName(ByVal p_journalType As Integer, _
                                       ByVal p_indexComparison As Integer, _
                                       ByRef p_rawRecordNum As Integer, _
                                       ByRef p_indexRawComparison As Integer, _
                                       ByRef p_businessDayCount As Integer, _
                                       ByRef p_filename As String, _
                                       ByRef p_journalLineCount As Integer) As Integer
        p_rawRecordNum = 0
        p_indexRawComparison = 0
        p_businessDayCount = 0
        p_filename = String.Empty
        p_journalLineCount = 0

        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Sends the journal type and day index. The reply must have at least five tab fields or
        ' parsing throws. Fields 1 and 2 later serve as the inclusive bounds of the line-reading
        ' loop, field 3 is the name source and field 4 the count used in the file name.
        result = SendCommand("FileNameCount", p_journalType.ToString() & vbTab & p_indexComparison.ToString(), returnedData)
        If result <> 0 Then Return result

        p_rawRecordNum = Integer.Parse(returnedData.Split(CType(vbTab, Char))(0))
        p_indexRawComparison = Integer.Parse(returnedData.Split(CType(vbTab, Char))(1))
        p_businessDayCount = Integer.Parse(returnedData.Split(CType(vbTab, Char))(2))
        p_filename = returnedData.Split(CType(vbTab, Char))(3)
        p_journalLineCount = Integer.Parse(returnedData.Split(CType(vbTab, Char))(4))

        Return 0
    End Function

    Private Function GetBinJournalFile_OneRecord(ByVal p_journalType As Integer, ByVal p_dayNumber As Integer, ByRef p_filename As String, ByRef p_recordText As StringBuilder, ByVal p_journalLineCount As Integer) As Integer
        p_filename = String.Empty
        p_recordText = New System.Text.StringBuilder()
        If (p_recordText.Length > 0) Then p_recordText.Remove(0, p_recordText.Length - 1)

        Dim result As Integer
        Dim rawRecordNum As Integer = 0
        Dim indexRawComparison As Integer = 0
        Dim businessDayCount As Integer = 0
        Dim journalFileName As String = String.Empty
        Dim journalLineCount As Integer = 0

        ' The device reply decides which line numbers belong to this day; the method only reads
        ' those lines.
        result = GetJournalFileName(p_journalType, p_dayNumber, rawRecordNum, indexRawComparison, businessDayCount, journalFileName, journalLineCount)
        If result <> 0 Then Return result

        Dim lineText As String
        Dim actualRecordNumberindexedJournaling As Decimal
        Dim actualRecordNumberindexedJournaling2 As Decimal

        If p_journalType = 1 Then
            ' The first eight characters of the name field are reordered as positions 4 to 7, 2 to
            ' 3, then 0 to 1, and the line count is padded to three digits. A name field ABCDEFGH
            ' with count 7 gives "BDT EFGHCDAB_007.txt". A field shorter than eight characters
            ' throws ArgumentOutOfRangeException.
            p_filename = "BDT " & journalFileName.Substring(4, 4) & journalFileName.Substring(2, 2) & journalFileName.Substring(0, 2) & "_" & journalLineCount.ToString("000") & ".txt"
        ElseIf p_journalType = 2 Then
            p_filename = "TXT " & journalFileName.Substring(4, 4) & journalFileName.Substring(2, 2) & journalFileName.Substring(0, 2) & "_" & journalLineCount.ToString("000") & ".txt"
        Else
            ' Any journal type other than 1 or 2 returns 9004, after FileNameCount has already
            ' been sent.
            Return 9004
        End If

        ' Reads every line from the first bound to the second, both included. When the first bound
        ' is greater, the loop does not run and the day is saved as an empty file. A failed line
        ' read returns its code, which stops the whole export.
        For nRecordNumber As Integer = indexRawComparison To businessDayCount
            If p_journalType = 1 Then 'bin
                actualRecordNumberindexedJournaling = CDec(nRecordNumber) / CDec(p_journalLineCount)
            ElseIf p_journalType = 2 Then 'txt
                actualRecordNumberindexedJournaling2 = CDec(nRecordNumber) / CDec(p_journalLineCount)
            End If

            lineText = String.Empty
            result = ReadJournalLine(p_journalType, nRecordNumber, lineText)
            If result <> 0 Then Return result

            p_recordText.Append(lineText)
        Next

        Return 0
    End Function

    '! Get full txt journal
    Public Function GetCompletJournal(ByVal p_journalType As Integer, ByVal p_pathFolder As String) As Integer
        Dim result As Integer

        Dim journalDayCount As Integer = 0
        Dim journalLineCount As Integer = 0
        ' Days are numbered from 1 to the stored day count, with one file per day. A count of 0
        ' writes nothing and returns 0.
        result = GetJournalStorageInfo(p_journalType, journalDayCount, journalLineCount)
        If result <> 0 Then Return result

        Dim recordText As StringBuilder = Nothing

        If journalDayCount > 0 Then
            For nDayNumber As Integer = 1 To journalDayCount
                Dim filename As String = String.Empty
                ' recordText is replaced with a new builder on each call, so each file holds only
                ' its own day's lines.
                result = GetBinJournalFile_OneRecord(p_journalType, nDayNumber, _
                                                    filename, recordText, journalLineCount)
                If result <> 0 Then Return result

                ' The file name is built per day, so two days whose replies give the same name
                ' field and count produce the same name and fall to the bracket counter below.
                Dim pathFile = System.IO.Path.Combine(p_pathFolder, filename)

                ' A failure to create the folder is swallowed. The write below then fails too,
                ' and returns -1.
                If Not IO.Directory.Exists(p_pathFolder) Then
                    Try
                        IO.Directory.CreateDirectory(p_pathFolder)
                    Catch
                    End Try
                End If

                ' For example, with N.txt and N(1).txt already present, the loop stops at
                ' N(2).txt.
                Dim nDublicateSave As Integer = 1
                ' Existing files are never overwritten. A counter in brackets is put before the
                ' extension and increased until a name that is not taken is found.
                Do While System.IO.File.Exists(pathFile)
                    pathFile = System.IO.Path.Combine(p_pathFolder, System.IO.Path.GetFileNameWithoutExtension(filename) & "(" & nDublicateSave.ToString() & ")" & System.IO.Path.GetExtension(filename))
                    nDublicateSave += 1
                Loop


                ' A write error stops the export with -1. Files already written for earlier
                ' days remain.
                Try
                    ' The False argument would overwrite, but the loop above has already chosen a
                    ' free name. Encoding.Default depends on the runtime and system settings, so
                    ' non-ASCII journal text is written with whatever encoding that gives.
                    Dim objWriter As New IO.StreamWriter(pathFile, False, System.Text.Encoding.Default)
                    objWriter.Write(recordText)
                    If objWriter IsNot Nothing Then
                        objWriter.Close()
                        objWriter.Dispose()
                        objWriter = Nothing
                    End If
                Catch
                    Return -1
                End Try

            Next
        End If
        Return 0
    End Function
#End Region

#Region "Progress and other"
    '! Get progress
    Public Function GetProgress(ByRef p_progress As Integer) As Integer
        ' p_progress stays -1 until a successful parse. A non-numeric or missing first field
        ' returns -1 as the code too.
        p_progress = -1
        Dim result As Integer
        Dim returnedData As String = String.Empty

        result = SendCommand("GetProgress", String.Empty, returnedData)
        If result <> 0 Then Return result

        Try
            p_progress = Convert.ToInt32(returnedData.Split(CType(vbTab, Char))(0))
        Catch
            Return -1
        End Try

        Return 0
    End Function

    Public Function FormatDecimalToInt(ByVal p_imputNumber As Decimal, ByVal p_decimalPlaces As Integer) As Integer
        ' Multiplies by ten to the given power and truncates toward zero. With 3 places, 12.3456
        ' gives 12345 and -1.2345 gives -1234. A result outside the Int32 range throws
        ' OverflowException.
        Return CInt(Math.Truncate(p_imputNumber * CDec(10 ^ p_decimalPlaces)))
    End Function

    Public Function FormatDecimalToString(ByVal p_imputNumber As Decimal) As String
        ' The fixed-point format with the invariant culture uses a period and that culture's
        ' default of two decimals on any machine, so 150 becomes "150.00" and 7.5 becomes "7.50".
        Return p_imputNumber.ToString("f", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Function GetPrinterFlagCode(ByRef p_value As Integer) As Integer
        p_value = 0
        Dim returnedData As String = String.Empty
        Dim result As Integer

        result = SendCommand("GetCmnCntr", "/CntrNm/5", returnedData)
        If result <> 0 Then Return result

        p_value = Integer.Parse(returnedData.Split(CType(vbTab, Char))(0))

        Return 0
    End Function
#End Region

#Region "Load data methods"
    Friend Function GetNumericParam(ByVal p_param1 As Integer, ByVal p_param2 As Integer, ByVal p_param3 As Integer, ByRef p_value As Double) As Integer
        p_value = 0
        Dim returnedData As String = String.Empty
        Dim result As Integer

        ' The three integers are tab-joined. The first reply field goes through mod_Numerics.Val
        ' into a Double, and p_value stays 0 on a failed send.
        result = SendCommand("SubtotalDataInDay", p_param1.ToString() & vbTab & p_param2.ToString() & vbTab & p_param3.ToString(), returnedData)
        If result <> 0 Then Return result

        p_value = mod_Numerics.Val(returnedData.Split(CType(vbTab, Char))(0))

        Return 0
    End Function

    Friend Function ReadPaymentsRegistration() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Only "0" or "1" in the second field is accepted, compared as exact text. Any other
        ' value, such as " 1", returns -1 and leaves the registration flag unchanged. On "1" the
        ' flag is set before the names load, so a failed load leaves it True with names only
        ' partly filled.
        result = SendCommand("FMInfo", "/ftyp/PAYMENT", returnedData)
        If result <> 0 Then Return result

        Select Case returnedData.Split(CType(vbTab, Char))(1)
            Case "0"
                m_paymentsRegistration = False
            Case "1"
                m_paymentsRegistration = True
                result = GetPaymentsType()
                If result <> 0 Then Return result
            Case Else
                Return -1
        End Select

        Return 0
    End Function

    Public Function GetPaymentsType() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The count comes from the second field of the /ptyp/1/ reply. Each name from 1 to the
        ' count is then read with its own request and stored at the same index. Names from an
        ' earlier load beyond the new count stay in the array but fall outside the GetPaymentNum
        ' search.
        result = SendCommand("FMInfo", "/ptyp/1/", returnedData)
        If result <> 0 Then Return result

        m_paymentsNum = Integer.Parse(returnedData.Split(CType(vbTab, Char))(1))

        For paymentNumber As Integer = 1 To m_paymentsNum
            result = SendCommand("GetCmnCntr", "/ptyp/" & paymentNumber.ToString(), returnedData)
            If result <> 0 Then Return result

            paymentsName(paymentNumber) = returnedData.Split(CType(vbTab, Char))(0)

        Next

        Return 0
    End Function

    Public Function GetVatRate(ByVal p_vatId As Byte, ByRef p_vatFlag As Byte, ByRef p_vatRate As Byte) As Integer
        p_vatFlag = 0
        p_vatRate = 0
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Both outputs are read from fields 1 and 2 through mod_Numerics.Val(Of Byte). They stay 0
        ' when the send fails.
        result = SendCommand("FMTAXINFO", p_vatId.ToString(), returnedData)

        If result <> 0 Then Return result

        p_vatFlag = mod_Numerics.Val(Of Byte)(returnedData.Split(CType(vbTab, Char))(1))
        p_vatRate = mod_Numerics.Val(Of Byte)(returnedData.Split(CType(vbTab, Char))(2))


        Return 0
    End Function

    Public Function GetVatRatesNum(ByRef p_vatRatesNum As Byte) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        result = SendCommand("FMInfo", "/ftyp/TAXES", returnedData)
        If result <> 0 Then Return result

        ' Byte.Parse throws OverflowException for counts over 255 and FormatException for
        ' non-numeric text. Unlike most ByRef outputs here, p_vatRatesNum is not reset first, so a
        ' failed send leaves the caller's value.
        p_vatRatesNum = Byte.Parse(returnedData.Split(CType(vbTab, Char))(1))

        Return 0
    End Function


    '! Set vat table
    Public Function SetVatTable(ByVal p_vatTable As String) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' The whole table goes to FMTABLE as one preformatted string. This one-argument method
        ' does not reach the native SetVatTable import, which takes separate rates.
        result = SendCommand("FMTABLE", p_vatTable, returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function

    Private Function GetPFMSerialNumber() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        result = SendCommand("FMInfo", "/ftyp/SERIALNUMBER", returnedData)
        If result <> 0 Then Return result

        ' Takes the second reply field whole, with no trimming, as the model reader below does.
        m_deviceSerialNumber = returnedData.Split(CType(vbTab, Char))(1)

        Return 0
    End Function

    Private Function GetPFMProductModelDescription() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        result = SendCommand("FMInfo", "/ftyp/MODEL", returnedData)
        If result <> 0 Then Return result

        m_deviceProductModelDescription = returnedData.Split(CType(vbTab, Char))(1)

        Return 0
    End Function

    Friend Function ReadFirmwareVersion() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Uses the first reply field, while ReadProtocolVersion takes the second field of an
        ' FMInfo reply. Open calls neither, so firmware and protocol stay Nothing until a caller
        ' runs them.
        result = SendCommand("GetCmnCntr", "/ctyp/1", returnedData)
        If result <> 0 Then Return result

        m_deviceFirmware = returnedData.Split(CType(vbTab, Char))(0)

        Return 0
    End Function

    Friend Function GetDeviceText(ByRef p_text As String) As Integer
        Dim returnedData As String = String.Empty
        Dim result As Integer

        ' p_text is written only after a successful send, so on failure it keeps the caller's
        ' value.
        result = SendCommand("GetCmnCntr", "/ctyp/3", returnedData)
        If result <> 0 Then Return result

        p_text = returnedData.Split(CType(vbTab, Char))(0)

        Return 0
    End Function

    Friend Function ReadProtocolVersion() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        result = SendCommand("FMInfo", "/ctyp/2", returnedData)
        If result <> 0 Then Return result

        m_deviceProtocolVersion = returnedData.Split(CType(vbTab, Char))(1)

        Return 0
    End Function

    Friend Function GetConfigText(ByVal p_configId As Integer, ByRef p_text As String) As Integer
        Dim returnedData As String = String.Empty
        Dim result As Integer

        result = SendCommand("FMSetup", p_configId.ToString(), returnedData)
        If result <> 0 Then Return result

        ' Returns the second field of the FMSetup reply for the given id, with p_text unchanged on
        ' a failed send.
        p_text = returnedData.Split(CType(vbTab, Char))(1)

        Return 0
    End Function

    Friend Function GetStoredValueText(ByVal p_valueId As Integer, ByRef p_index As Integer, ByRef p_text As String) As Integer
        Dim returnedData As String = String.Empty
        Dim result As Integer

        ' Value id and index are tab-joined. p_index is ByRef but is only read.
        result = SendCommand("GetDeviceState", p_valueId.ToString() & vbTab & p_index.ToString(), returnedData)
        If result <> 0 Then Return result

        p_text = returnedData.Split(CType(vbTab, Char))(1)

        Return 0
    End Function

    Friend Function CheckFiscalLicence(ByRef p_licenceValid As Boolean) As Integer
        Dim returnedData As String = String.Empty
        p_licenceValid = False
        Dim result As Integer

        ' Validity rests only on the command succeeding. The reply text is not examined, and any
        ' nonzero code leaves p_licenceValid False.
        result = SendCommand("CheckLicence", "/ltyp/1", returnedData)
        If result <> 0 Then Return result

        p_licenceValid = True
        Return 0
    End Function
#End Region

#Region "Day state"

    Private Function GetBinDataInDay(ByRef p_binDataInDay As Boolean) As Integer
        Dim returnedData As String = String.Empty
        p_binDataInDay = False
        Dim result As Integer


        ' The three day flags here share one rule: "1" in the second field gives True, "0" gives
        ' False, and anything else returns -1 with the flag left False.
        result = SendCommand("FMInfo", "/ftyp/BINDATA", returnedData)
        If result <> 0 Then Return result

        Select Case returnedData.Split(CType(vbTab, Char))(1)
            Case "0"
                p_binDataInDay = False
            Case "1"
                p_binDataInDay = True
            Case Else
                Return -1
        End Select

        Return 0
    End Function

    Private Function GetTxtDataInDay(ByRef p_txtDataInDay As Boolean) As Integer
        Dim returnedData As String = String.Empty
        p_txtDataInDay = False
        Dim result As Integer

        result = SendCommand("FMInfo", "/ftyp/JRNLDATA", returnedData)
        If result <> 0 Then Return result

        Select Case returnedData.Split(CType(vbTab, Char))(1)
            Case "0"
                p_txtDataInDay = False
            Case "1"
                p_txtDataInDay = True
            Case Else
                Return -1
        End Select

        Return 0
    End Function

    Private Function GetBinDayEndInDay(ByRef p_binDayEndInDay As Boolean) As Integer
        Dim returnedData As String = String.Empty
        p_binDayEndInDay = False
        Dim result As Integer

        result = SendCommand("FMInfo", "/ftyp/BINBALEND", returnedData)
        If result <> 0 Then Return result

        Select Case returnedData.Split(CType(vbTab, Char))(1)
            Case "0"
                p_binDayEndInDay = False
            Case "1"
                p_binDayEndInDay = True
            Case Else
                Return -1
        End Select

        Return 0
    End Function

    Public Function GetDailyBalanceRequired(ByRef p_dailyBalanceIsRequired As Boolean) As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty
        Dim lastZ As Date
        Dim lastDailyBalanceZ As Date

        p_dailyBalanceIsRequired = False
        ' DAYOPENED decides the path. "0" marks the day closed and returns at once without reading
        ' dates. "1" reads two dates and compares them. Anything else returns -1 and leaves
        ' m_dayIsOpen as it was.
        result = SendCommand("FMInfo", "/ftyp/DAYOPENED", returnedData)
        If result <> 0 Then Return result

        Select Case returnedData.Split(CType(vbTab, Char))(1)
            Case "0"
                m_dayIsOpen = False
                p_dailyBalanceIsRequired = False
                Return 0 ' not error, the day is not open and daily balance not required
            Case "1"
                m_dayIsOpen = True
                ' m_dayIsOpen is set before the date reads, so it stays True even when a later
                ' step fails.
                result = SendCommand("GetDateTime", "/type/1", returnedData)
                If result <> 0 Then Return result

                ' Only the first eight characters of the second field are used, rebuilt as
                ' dd.MM.yyyy. Hour and minute are dropped, so two dates on the same day compare
                ' equal. Short or malformed text throws an exception instead of returning a code.
                returnedData = returnedData.Split(CType(vbTab, Char))(1)
                lastDailyBalanceZ = Date.ParseExact(returnedData.Substring(0, 2) & "." & returnedData.Substring(2, 2) & "." & returnedData.Substring(4, 4), "dd.MM.yyyy", System.Globalization.CultureInfo.InvariantCulture)

                result = SendCommand("GetDateTime", "/type/230", returnedData)
                If result <> 0 Then Return result

                returnedData = returnedData.Split(CType(vbTab, Char))(1)
                lastZ = Date.ParseExact(returnedData.Substring(0, 2) & "." & returnedData.Substring(2, 2) & "." & returnedData.Substring(4, 4), "dd.MM.yyyy", System.Globalization.CultureInfo.InvariantCulture)

                ' A balance is required only when the type 230 date is strictly later than the
                ' type 1 date. One day later gives True; the same day gives False.
                If lastZ > lastDailyBalanceZ Then
                    p_dailyBalanceIsRequired = True
                    Return 0  ' day state recived, all variables set
                End If

                p_dailyBalanceIsRequired = False
                Return 0
            Case Else
                Return -1
        End Select
    End Function
#End Region

#Region "State machine"
    Private Function AbortCommand() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' If the abort fails, its code is returned and DailyBalanceEnd is not sent. Once the abort
        ' succeeds, the method returns 0 whatever DailyBalanceEnd reports.
        result = SendCommand("AbortCommand", String.Empty, returnedData)
        If result <> 0 Then Return result
        result = DailyBalanceEnd()
        If result <> 0 Then
        End If


        Return 0
    End Function

    Private Function DailyBalanceEnd() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Sent after every successful abort and once during Open. Every caller in this class
        ' ignores its code.
        result = SendCommand("DailyBalanceEnd", "/ControlNm/0", returnedData)
        If result <> 0 Then Return result

        Return 0
    End Function
#End Region

#Region "Device state"
    Public Function GetFiscalPrinterState() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        ' Sends FMInfo with the bare parameter "1" and stores the second field. Open reads the
        ' state right after connecting and again after an abort. A non-numeric field throws
        ' FormatException and keeps the old state.
        result = SendCommand("FMInfo", "1", returnedData)
        If result <> 0 Then Return result


        m_deviceStateNumber = Integer.Parse(returnedData.Split(CType(vbTab, Char))(1))


        Return 0
    End Function

    Public Function GetFiscalState() As Integer
        Dim result As Integer
        Dim returnedData As String = String.Empty

        m_deviceFiscalState = False
        ' The flag is cleared before the request, so any failure leaves it False. Only the value 2
        ' sets it; 0, 1 or other numbers keep it False.
        result = SendCommand("FMInfo", "/ftyp/FISCALSTATE", returnedData)
        If result <> 0 Then Return result


        If Integer.Parse(returnedData.Split(CType(vbTab, Char))(1)) = 2 Then
            m_deviceFiscalState = True
        End If
        Return 0
    End Function
#End Region

#Region "Get Error Description"
    Public Sub GetFiscalPrinterError(ByVal p_errorCode As Integer, ByRef p_errorDescription As String)
        Dim outerror As String = String.Empty

        ' Every listed code maps to fixed text in this table; the native GetErrorText is not
        ' called, so a new code needs its own case here. -29001 is also the code EndOfDay returns
        ' for an unknown type.
        Select Case p_errorCode
            Case 0
                'No error
            Case 106  'GALTEDOR_PORTNOTOPEN - Communication error 
                outerror = "Сom port is not opened."
            Case 108  'GALTEDOR_CANTOPENPORT - Communication error 
                outerror = "Cant open com port."
            Case 109  'GALTEDOR_RECEIVE - Communication error 
                outerror = "Wait more time - select long network response time if printer is communication in LAN/WAN, set time out in PC-POS. (or printer turn off during printing, set communication port to another port)"
            Case 207  'GALTEDOR_CLOSED - Circuit error 
                outerror = "Create the invalid xml request."
            Case 210  'GALTEDOR_OPEN - Circuit error 
                outerror = "- Enter wrong pin code" & vbCrLf & _
                           "- Insert new sim card or sim card with wrong barcode" & vbCrLf & _
                           "- Insert back up card of other printer"
            Case 213  'GALTEDOR_NOTSUPPORTED - Communication error 
                outerror = "Printer is damaged or command not supported."
            Case 214  'GALTEDOR_PREPARE - Reply preparation error 
                outerror = "Printer is damaged or command not supported."
            Case 215  'GALTEDOR_HARDWARE - Critical failure 
                outerror = "Management system Error" & vbCrLf & _
                           "1. Inventory should be approved before, cash operations can start." & vbCrLf & _
                           "2. Inventory should be approved before, cash operations can start." & vbCrLf & _
                           "3. Inventory should be approved before, cash operations can start." & vbCrLf & _
                           "4. Credentials is not correct." & vbCrLf & _
                           "5. Credentials is not correct." & vbCrLf & _
                           "6. Credentials is not correct, double approve is not allowed." & vbCrLf & _
                           "7. Measure units number is exceeded." & vbCrLf & _
                           "8. Managemacommand is not correct, measure unit already exists." & vbCrLf & _
                           "9. Managemacommand is not correct, measure unit doesn’t exists." & vbCrLf & _
                           "10. Single discount (markup) or adjustment already exists." & vbCrLf & _
                           "11. Credentials is not correct, adjustment downgrade to value, the double approve is not allowed." & vbCrLf & _
                           "FiscalMemory Managment System Error" & vbCrLf & _
                           "1. No values in field, can not add tax id it already exists." & vbCrLf & _
                           "2. No values in field, tax id does not exists." & vbCrLf & _
                           "3. Enter proper %, value or none for Tax id." & vbCrLf & _
                           "4. Tax id missing, tax id is missing." & vbCrLf & _
                           "5. Tax amount exceeded." & vbCrLf & _
                           "ScheduledReports Managment System Error" & vbCrLf & _
                           "1. Operator is not defined." & vbCrLf & _
                           " Transaction Managment System Error" & vbCrLf & _
                           "1. Operator is not defined." & vbCrLf & _
                           "2. Cashier is not defined." & vbCrLf & _
                           "3. Name already exist." & vbCrLf & _
                           "4. Name already exist." & vbCrLf & _
                           "5. Use names in integer numeric interval 2-19." & vbCrLf & _
                           "6. Type must be 0-none, 1-Rebate," & vbCrLf & _
                           "2-Quantity(item), 3-Credit Card, 4-Debit Card, 5-Credit Note, 6-AmounIn, 7-AmounOut or 8-UnitInOu" & vbCrLf & _
                           "7. Type 4 Payment type denied or Type 5,6,7 Cash register empty." & vbCrLf & _
                           "8. Value is required." & vbCrLf & _
                           "9. Payment values does not match." & vbCrLf & _
                           "10. Change in cash register insufficient." & vbCrLf & _
                           "11. The emaj empty" & vbCrLf & _
                           "Flages management system error" & vbCrLf & _
                           "1. Number of flages are exceeded, only 5 flages are allowed." & vbCrLf & _
                           "2. Flag already exists." & vbCrLf & _
                           "3. Flag character is not valid" & vbCrLf & _
                           "4. Flag does not exists" & vbCrLf & _
                           "5. Flag in use" & vbCrLf & _
                           "6. The transactions sum exceeds 9 999 999,99." & vbCrLf & _
                           "AgrMgt module Managment System Error" & vbCrLf & _
                           "1.	Agr is not defined." & vbCrLf & _
                           "2.	Agr name exist." & vbCrLf & _
                           "FLAGS:" & vbCrLf & _
                           "1.	Total value of all transactions since agreement was defined has been exceeded." & vbCrLf & _
                           "	Single value" & vbCrLf & _
                           "2.	Single percentage" & vbCrLf & _
                           "3.	Consecutive value" & vbCrLf & _
                           "4.	Consecutive percentage" & vbCrLf & _
                           "5.	Result after transaction is a negative total. " & vbCrLf & _
                           "6.	Invalid description has been issued." & vbCrLf & _
                           "7.	Another FLAG has to be used, this one can not be used for aggrement."
            Case 216  'GALTEDOR_MANDATORY - Challenge error 
                outerror = "Enter proper value."
            Case 217  'GALTEDOR_UNDEF - Challenge error 
                outerror = "Use another command or enter proper value."
            Case 218  'GALTEDOR_FRAME - Challenge error 
                outerror = "Enter proper value."
            Case 219  'GALTEDOR_SYSTEMTIMESET - Please check Date/Time 
                outerror = "Set date/time."
            Case 224  'GALTEDOR_TRYANOTHER - Please try other command 
                outerror = "(EXIV) - Print X tax report to daily tax report." & vbCrLf & _
                           "(EXINVZTXTPT) - Print scheduled tax period report first, Z can not be signed if no scheduled reports printed."
            Case 225  'GALTEDOR_NOTACTIVATED - Fiscal printing is disallowed! 
                outerror = "Activate fiscal paper."
            Case 301  'GALTEDOR_NOPAPER - Load paper in EJ 
                outerror = "Load paper roll (and do the onlin procedure)."
            Case 302  'GALTEDOR_EMJLOW - Send SF/Collect EJ 
                outerror = "Send SF/Collect EJ"
            Case 303  'GALTEDOR_ONLINE - Hardware failure 
                outerror = "Reset the device."
            Case 304  'GALTEDOR_NODEVICE - Not found 
                outerror = "Open MP-10 or MP-80 Device Driver from ControlPanel/Hardware"
            Case 401  'GALTEDOR_EFOXCMD - Incorrect command 
                outerror = "Use another command or enter proper value."
            Case 403  'GALTEDOR_LIMIT - Value permited to upper limit 
                outerror = "Enter proper value."
            Case 404  'GALTEDOR_TEXTNOTFOUND - Can not find text definition 
                outerror = "Enter proper value."
            Case 405  'GALTEDOR_INVALIDPERCENT - Invalid derived value for percentage 
                outerror = "Enter proper value."
            Case 406  'GALTEDOR_ENDOFRECEIPT - End of receipt 
                outerror = "Enter proper value."
            Case 501  'GALTEDOR_INVALIDSTATE - Invalid current state 
                outerror = "Use another command."
            Case 502  'GALTEDOR_NOABORT - Command can not be aborted 
                outerror = "Use another command."
            Case 111  'GALTEDOR_FAILED - Communication error
                outerror = "Communication failed, invalid print text response data, try again or reset device (no daily balances)"
            Case 201  'GALTEDOR_COMMON - Circuit error 
                outerror = "Wrong transaction data, maybe structure error"
            Case 203  'GALTEDOR_INVDATABASE - Circuit error 
                outerror = "Start program. Program notification performed."
            Case 321  'GALTEDOR_INVINIT - Invalid HW library initialisation 
                outerror = "Invalid HW library initialisation."
            Case 503  'GALTEDOR_FULLRAM - Critical failure 
                outerror = "Follow instructions on PC-POS Command List." & vbCrLf & _
                           "Fiscal Memory full, start end of day procedure." & vbCrLf & _
                           "Exceeded manager flash full" & vbCrLf & _
                           "Exceeded episode flash full"
            Case 504  'GALTEDOR_BC - Challenge error 
                outerror = "Meet the logical condition." & vbCrLf & _
                           "Meet the logical condition." & vbCrLf & _
                           "Meet the logical condition." & vbCrLf & _
                           "Number of scheduled reports in the day exceeded." & vbCrLf & _
                           "Start new day to print report." & vbCrLf & _
                           "Cannot void transaction - no items." & vbCrLf & _
                           "Cannot void transaction - no payments."
            Case 505  'GALTEDOR_FULLEMJ - Critical failure 
                outerror = "Critical failure, electronic journal full."
            Case 901  'GALTEDOR_DENIED - Certified module can not be started 
                outerror = "Notify platform vendor. Use platform vendor customer support." & vbCrLf & _
                           "Sealed with Certs. More details in the doc. ""EZEFOX"" DLL in EZEFOX.C file Exceeded fiscal/non-fiscal mode. User logged out." & vbCrLf & _
                           "Download files from OS / Device in Device Manager (including Fiscal memory)."
            Case 902  'GALTEDOR_STARTUP - Challenge error 
                outerror = "Variables Init in EZEFOX.C file" & vbCrLf & _
                           "Variables Init in EZEFOX.C file" & vbCrLf & _
                           "Need more complex check on execution mode" & vbCrLf & _
                           "Cannot open manager pipe with certain name Check ControlNm and Control type data (must be in allowed set), Class/Place/Service name. (One of them is unknown)."
            Case 903  'GALTEDOR_FAILURE - Hardware failure 
                outerror = "Hardware failure."
            Case 209  'GALTEDOR_ILLEGAL - Wrong PIN
                outerror = "Wrong PIN."
            Case 211  'GALTEDOR_PIN - PIN is required 
                outerror = "No SimCard (or read only) inserted, insert sim card."
            Case 291  'GALTEDOR_PERMISSION - PIN denied for underlying file system 
                outerror = """deviceproduct/deviceserialnumber""  can’t be the same on SimCard and backup files. Define proper file for backup on SimCard." & vbCrLf & _
                           "Write new file on sim card different than backup." & vbCrLf & _
                           "Different print tex for logo is necessery."

            Case 292  'GALTEDOR_BARCODE - Ilegal barcode on SimCard or dual usage of SimCards 
                outerror = "Change the SimCard barcode OR " & vbCrLf & _
                           "This cmd successful OR Sim card with non-matching bar code inserted." & vbCrLf & _
                           "Remove  the SimCard" & vbCrLf & _
                           "Insert proper sim card ."
            Case 293  'GALTEDOR_CONFIG - Product does not matches configuration 
                outerror = "Insert the sim card beloning to this printer OR admit masterPIN during running fiscal printer Application and offline. Connection to BOU is OK."
            Case 294  'GALTEDOR_SEALED - Challenge error 
                outerror = "Use another command or enter proper value."
            Case 295  'GALTEDOR_CERTIFICATE - Certificate damaged 
                outerror = "Change simcard and do the vendor recovery procedure. Send EJ to server after " & vbCrLf & _
                           "If problem occurs multiple times send printer to aproved vendor for repair."
            Case 296  'GALTEDOR_HWDAMAGED - Hardware does not matches configuration 
                outerror = "Software is damaged or wrong Sim Card is found. Change simcard and do the vendor recovery procedure. If problem occurs multiple times send printer to approved vendor for repair."
            Case 297  'GALTEDOR_BEYONDINTERVAL - The date is beyond the interval 
                outerror = "Set date/time out of place."
            Case -101
                outerror = "CMD NOT SUPPORTED"
            Case -102
                outerror = "CMD PARAMETER NOT SUPPORTED"
            Case -103
                outerror = "DEVICE NOT READY"
            Case -104
                outerror = "NO BACKUP CARD"
            Case -105
                outerror = "INSPECTION REQUEST"
            Case -106
                outerror = "GSM STATUS"
            Case -107
                outerror = "BARCODE DAMAGED"
            Case -108
                outerror = "DOUBLE APPROVE FAILED"
            Case -109
                outerror = "MEASURE UNIT NUMBER EXCEEDED"
            Case -110
                outerror = "MEASURE UNIT EXISTS"
            Case -111
                outerror = "MEASURE UNIT DOES NOT EXISTS"
            Case -112
                outerror = "FORMER DISCOUNT"
            Case -113
                outerror = "NONZERO DOUBLE APPROVE FAILED"
            Case -201
                outerror = "TAX ID EXISTS"
            Case -202
                outerror = "TAX ID NOT EXISTS"
            Case -203
                outerror = "TAX ID VALUES INVALID"
            Case -204
                outerror = "TAX ID DOES NOT EXIST"
            Case -205
                outerror = "TAX AMOUNT EXCEEDED"
            Case -301
                outerror = "OPERATOR IS NOT DEFINED"
            Case -302
                outerror = "CASHIER IS NOT DEFINED"
            Case -303
                outerror = "PAYMENT NAME ALREADY EXISTS"
            Case -304
                outerror = "INVALID PAYMENT NAME"
            Case -305
                outerror = "WRONG INTEGER NUMBER"
            Case -306
                outerror = "INVALID PAYMENT TYPE"
            Case -307
                outerror = "PAYMENT DENIED"
            Case -308
                outerror = "PAYMENT VALUE IS REQUIRED"
            Case -309
                outerror = "PAYMENTS VALUES INVALID"
            Case -310
                outerror = "INSUFFICIENT CASH"
            Case -311
                outerror = "EMAIJ EMPTY"
            Case -401
                outerror = "FLAG NUMBER EXCEEDED"
            Case -402
                outerror = "FLAG EXISTS"
            Case -403
                outerror = "FLAG VALUES INVALID"
            Case -404
                outerror = "FLAG NOT EXISTS"
            Case -405
                outerror = "FLAG IS USED"
            Case -406
                outerror = "TRANSACTION VALUE EXCEEDED"
            Case -501
                outerror = "AGR IS NOT DEFINED"
            Case -502
                outerror = "AGR NAME EXIST"
            Case -601
                outerror = "AGR VALUE EXCEEDED"
            Case -621
                outerror = "SINGLE VALUES EXCEEDED"
            Case -622
                outerror = "SINGLE PERCENTAGE EXCEEDED"
            Case -623
                outerror = "CONSECUTIVE VALUES EXCEEDED"
            Case -624
                outerror = "CONSECUTIVE PERCENTAGE EXCEEDED"
            Case -625
                outerror = "NEGATIVE TOTAL"
            Case -626
                outerror = "INVALID DESCRIPTION"
            Case -641
                outerror = "CMD NOT COMPLITED"
            Case -20001
                outerror = "Not implemented"
            Case -29000
                outerror = "No backup card available"
            Case -29001
                outerror = "Fiscal receipt not started"
            Case -29002
                outerror = "Fiscal receipt is not empty"
            Case -29003
                outerror = "Inspection request"
            Case Else
                ' Unlisted codes get this text with the number inserted. This includes -1,
                ' returned by several parsers in this class, and 9004, returned for an unknown
                ' journal type.
                outerror = "Unknown error with kod: " & p_errorCode & ", serach further description in the Welvatec guidance document."
        End Select

        p_errorDescription = outerror
    End Sub
#End Region

End Class
