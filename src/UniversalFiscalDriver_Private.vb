Imports Exa.OBERON.Devices
Imports Exa.OBERON.Devices.Device
Imports Exa.OBERON.Devices.FiscalModule

Imports Exa.Basic.Debug
Imports Exa.Basic.Exceptions
Imports Exa.Basic.Numerics

Partial Friend Module FiscalDriverModule

    Partial Public NotInheritable Class UniversalFiscalDriver

        ''' <summary>
        ''' The header's user section has this many lines on the device.
        ''' </summary>
        Private Const Header_UserSection_Lines As Integer = 4

        ''' <summary>
        ''' The answer for a nonzero device return code: its number and the device's error text.
        ''' </summary>
        Private Function Device_Error(ByVal ReturnCode As Integer) As mod_Exceptions.ExaException
            Device_Error = mod_Exceptions.GetDefault
            Device_Error.ErrNumber = ReturnCode
            Device_Error.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
        End Function

#Region "Communication"

        ''' <summary>
        ''' Connects with the port settings of Communication. The cashier is set first, so that
        ''' Open sends it to the device.
        ''' </summary>
        Private Function Communication_Open_Private() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Communication_Open_Private = mod_Exceptions.GetDefault

            GalteDorFiscalUniversalDriver.Initialize(Communication.Port_Type = cls_Communication.enm_Port_Type.Serial, Communication.Port_Number, Communication.Port_Speed)
            GalteDorFiscalUniversalDriver.cashierName = If(Name_Cashier, String.Empty)

            ReturnCode = GalteDorFiscalUniversalDriver.Open
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Communication_Open_Private.Result = True
        End Function

        Private Function Communication_Close_Private() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Communication_Close_Private = mod_Exceptions.GetDefault

            ReturnCode = GalteDorFiscalUniversalDriver.Close
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Communication_Close_Private.Result = True
        End Function

        ''' <summary>
        ''' Asks the device for the fiscal licence; its answer is kept in isLicenceValid, which the
        ''' receipt, report and cash jobs check. A refusal is logged here, not an error of the
        ''' connection.
        ''' </summary>
        Private Function Fiscal_Printer_Initialize() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Fiscal_Printer_Initialize = mod_Exceptions.GetDefault

            ReturnCode = GalteDorFiscalUniversalDriver.CheckFiscalLicence(GalteDorFiscalUniversalDriver.isLicenceValid)
            If ReturnCode <> 0 Then
                mod_Debug.Console._Write("CheckFiscalLicence", Device_Error(ReturnCode).Description, "LICENSE_VALIDATION_ERROR", Name_Device, cls_Console.enm_MessageTypes.Warning, cls_Console.enm_CategoryTypes.FiscalModule)
            End If

            _Fiscal_Module_Name = GalteDorFiscalUniversalDriver.deviceProductModelDescription

            Fiscal_Printer_Initialize.Result = True
        End Function

        Private Function Journal_Master_Initialize() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Journal_Master_Initialize = mod_Exceptions.GetDefault

            ReturnCode = GalteDorFiscalUniversalDriver.GetBinJournalInfo
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            ReturnCode = GalteDorFiscalUniversalDriver.GetTxtJournalInfo
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Journal_Master_Initialize.Result = True
        End Function

        ''' <summary>
        ''' Saves the binary and text journals into Journal_Path_OBERON_Data_System_Fiscal, unless
        ''' the journal still has the line count taken before the receipt or report.
        ''' </summary>
        Private Function Journal_Master_Save_AT_SAVINGPATH(ByVal RecordCount_Bytes_Master As Integer) As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Dim RecordCount As Integer
            Dim RecordCount_Bytes As Integer
            Journal_Master_Save_AT_SAVINGPATH = mod_Exceptions.GetDefault

            If String.IsNullOrEmpty(Journal_Path_OBERON_Data_System_Fiscal) Then
                Journal_Master_Save_AT_SAVINGPATH.Description = "JOURNAL_PATH_IS_NOT_SET"
                Exit Function
            End If

            ReturnCode = GalteDorFiscalUniversalDriver.GetJournalStorageInfo(1, RecordCount, RecordCount_Bytes)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            If RecordCount_Bytes <> RecordCount_Bytes_Master Then
                For Journal_Type As Integer = 1 To 2
                    ReturnCode = GalteDorFiscalUniversalDriver.GetCompletJournal(Journal_Type, Journal_Path_OBERON_Data_System_Fiscal)
                    If ReturnCode <> 0 Then Return Device_Error(ReturnCode)
                Next
            End If

            Journal_Master_Save_AT_SAVINGPATH.Result = True
        End Function

#End Region

#Region "Printing"

        ''' <summary>
        ''' Prints each non-empty line of Text into the open receipt, cut to Printer_Row_Lenght.
        ''' </summary>
        Private Function Print_Lines(ByVal Text As String) As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Print_Lines = mod_Exceptions.GetDefault

            If Text <> Nothing Then
                For Each Line As String In Text.Replace(vbCrLf, vbLf).Split(CChar(vbLf))
                    If Line.Length <> 0 Then
                        ' Free text goes as message type 2, as CashIn prints its description.
                        ReturnCode = GalteDorFiscalUniversalDriver.PrintRecMessage(2, Left(Line, Fiscal_Data.Fiscal_Const.Printer_Row_Lenght))
                        If ReturnCode <> 0 Then Return Device_Error(ReturnCode)
                    End If
                Next
            End If

            Print_Lines.Result = True
        End Function

        ''' <summary>
        ''' Finds the device VAT id of an item's rate: the first entry of VAT_Rates with that rate,
        ''' for an invoice the first one flagged Enable_Sale_NoFiscal_NonChange.
        ''' </summary>
        Private Function Print_VAT_Line(ByVal Fiscal_Data As Fiscal_Data, ByVal VAT_Rate As Double, ByVal VAT_Type As Integer, ByVal ReturnablePackage As Boolean, ByVal Invoice As Boolean, ByRef VatRate As Short) As mod_Exceptions.ExaException

            Print_VAT_Line = mod_Exceptions.GetDefault

            For I As Integer = 1 To Fiscal_Data.VAT_Rates.Count - 1
                If Fiscal_Data.VAT_Rates(I).Rate = VAT_Rate AndAlso (Invoice = False OrElse Fiscal_Data.VAT_Rates(I).Flags = FiscalModule.Fiscal_Data.enm_VAT_Rate_Flag.Enable_Sale_NoFiscal_NonChange) Then
                    VatRate = CShort(I)
                    Print_VAT_Line.Result = True
                    Exit Function
                End If
            Next

            Print_VAT_Line.Description = "VAT_RATE_IS_NOT_ON_THE_DEVICE: " & VAT_Rate & " %"
        End Function

        ''' <summary>
        ''' At_Time_Interval prints the fiscal memory's detailed report from Date_Time to the end of
        ''' that day. The Id11 variant prints that day's text journal as a non-fiscal document.
        ''' </summary>
        Private Function Print_Document_Copy_At_Time_Interval(ByVal Copy As Driver_Common.enm_Fiskal_Document_Copy, ByVal Date_Time As Date, ByVal thestartdate As Long) As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Print_Document_Copy_At_Time_Interval = mod_Exceptions.GetDefault

            If Copy <> Driver_Common.enm_Fiskal_Document_Copy.AtTheZNumber_Through_NonFiscal_System_Id11 Then
                ' Report type 2 is by date, printout type 4 the fiscal detailed one; the dates are
                ' written as Balance writes them.
                ReturnCode = GalteDorFiscalUniversalDriver.PrintReport(2, 4, Format(Date_Time, "yyyy-MM-ddHH:mm:ss"), Format(Date_Time, "yyyy-MM-dd") & "23:59:59")
                If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

                Print_Document_Copy_At_Time_Interval.Result = True
                Exit Function
            End If

            ' The text journal is exported a file a day into a folder of its own, and the files
            ' of that day are read back.
            Dim Folder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, Guid.NewGuid.ToString)
            Dim Text As String = String.Empty
            ReturnCode = GalteDorFiscalUniversalDriver.GetCompletJournal(2, Folder)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            If System.IO.Directory.Exists(Folder) Then
                For Each File As String In System.IO.Directory.GetFiles(Folder, "TXT " & Format(Date_Time, "yyyyMMdd") & "_*")
                    Text = Text & System.IO.File.ReadAllText(File, System.Text.Encoding.Default)
                Next
                System.IO.Directory.Delete(Folder, True)
            End If

            If Text.Length = 0 Then
                Print_Document_Copy_At_Time_Interval.Description = "NO_DOCUMENT_IN_THE_JOURNAL_AT: " & Format(Date_Time, "yyyy-MM-dd")
                Exit Function
            End If

            Return Print_NoFiscalDocument(Text)
        End Function

#End Region

#Region "Host"

        ''' <summary>
        ''' True when the host's settings place the business in Belgrade.
        ''' </summary>
        Private Function IsBelgrade() As Boolean
            Return {"BEOGRAD", "BELGRADE"}.Contains(Trim(_OBERON_ApplicationSettings.Company_City).ToUpperInvariant)
        End Function

        Private Sub StatusBar_Show(ByVal Text As String, ByVal Value As Integer, ByVal Visible As Boolean)
            RaiseEvent ev_StatusBar_Change(Text, Value, Visible)
        End Sub

        ''' <summary>
        ''' Closes a connection that is still open.
        ''' </summary>
        Private Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing AndAlso Me.Communication_IsOpen Then
                    Communication_Close()
                End If
            End If
            Me.disposedValue = True
        End Sub

#End Region

#Region "Fiscal_Data_Read"

        Private Function Fiscal_Data_Read_Flags() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Fiscal_Data_Read_Flags = mod_Exceptions.GetDefault

            ReturnCode = GalteDorFiscalUniversalDriver.ReadFirmwareVersion
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)
            Fiscal_Data.Firmware_Version = GalteDorFiscalUniversalDriver.deviceFirmware

            ReturnCode = GalteDorFiscalUniversalDriver.GetPrinterFlagCode(Fiscal_Data.Printer_Flag_Code)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Fiscal_Data_Read_Flags.Result = True
        End Function

        Private Function Fiscal_Data_Read_Counters(ByVal afterBill As Boolean, ByVal Verify As Boolean) As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Fiscal_Data_Read_Counters = mod_Exceptions.GetDefault

            ReturnCode = GalteDorFiscalUniversalDriver.GetPrinterCounterValue(Fiscal_Data.Printer_Counter)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            ReturnCode = GalteDorFiscalUniversalDriver.GetPrinterStateValue(Fiscal_Data.Printer_State)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            ReturnCode = GalteDorFiscalUniversalDriver.GetPrinterModeValue(Fiscal_Data.Printer_Mode)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            ReturnCode = GalteDorFiscalUniversalDriver.GetPrinterLimitValue(Fiscal_Data.Printer_Limit)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Fiscal_Data_Read_Counters.Result = True
        End Function

        ''' <summary>
        ''' Model and serial number as Open read them, then the protocol version and fiscal state.
        ''' </summary>
        Private Function Fiscal_Data_Read_DeviceInformation(ByVal Verify As Boolean) As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Fiscal_Data_Read_DeviceInformation = mod_Exceptions.GetDefault

            Fiscal_Data.Model = GalteDorFiscalUniversalDriver.deviceProductModelDescription
            Fiscal_Data.Serial_Number = GalteDorFiscalUniversalDriver.deviceSerialNumber

            ReturnCode = GalteDorFiscalUniversalDriver.ReadProtocolVersion
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)
            Fiscal_Data.Protocol_Version = GalteDorFiscalUniversalDriver.deviceProtocolVersion

            ReturnCode = GalteDorFiscalUniversalDriver.GetFiscalState
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)
            Fiscal_Data.Fiscal_State = GalteDorFiscalUniversalDriver.deviceFiscalState

            Fiscal_Data_Read_DeviceInformation.Result = True
        End Function

        Private Function Fiscal_Data_Read_PrintServiceInformation() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim EX As mod_Exceptions.ExaException

            EX = Fiscal_Data_Read_DeviceInformation(False)
            If EX.Result = False Then Return mod_Exceptions.Get(EX)

            Return Print_NoFiscalDocument("Model: " & Fiscal_Data.Model & vbNewLine & _
                                          "Serial number: " & Fiscal_Data.Serial_Number & vbNewLine & _
                                          "Protocol version: " & Fiscal_Data.Protocol_Version & vbNewLine & _
                                          "Fiscal state: " & Fiscal_Data.Fiscal_State.ToString)
        End Function

        Private Function Fiscal_Data_Read_All_Text() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Fiscal_Data_Read_All_Text = mod_Exceptions.GetDefault

            ReturnCode = GalteDorFiscalUniversalDriver.GetDeviceText(Fiscal_Data.Device_Text)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Return Fiscal_Data_Read_Print_Header_TextUserSection(False)
        End Function

        ''' <summary>
        ''' Set-up text 1 is the print position and 2 the font.
        ''' </summary>
        Private Function Fiscal_Data_Read_Print_Position_and_Fonts(ByVal Verify As Boolean) As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Fiscal_Data_Read_Print_Position_and_Fonts = mod_Exceptions.GetDefault

            ReturnCode = GalteDorFiscalUniversalDriver.GetConfigText(1, Fiscal_Data.Print_Position)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            ReturnCode = GalteDorFiscalUniversalDriver.GetConfigText(2, Fiscal_Data.Print_Font)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Fiscal_Data_Read_Print_Position_and_Fonts.Result = True
        End Function

        ''' <summary>
        ''' Stored value 1 holds the header's user lines, indexed from 1.
        ''' </summary>
        Private Function Fiscal_Data_Read_Print_Header_TextUserSection(ByVal Verify As Boolean) As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Dim Lines(Header_UserSection_Lines - 1) As String
            Fiscal_Data_Read_Print_Header_TextUserSection = mod_Exceptions.GetDefault

            For Line As Integer = 1 To Header_UserSection_Lines
                ReturnCode = GalteDorFiscalUniversalDriver.GetStoredValueText(1, Line, Lines(Line - 1))
                If ReturnCode <> 0 Then Return Device_Error(ReturnCode)
            Next
            Fiscal_Data.Text_Header.Header_UserSection = Join(Lines, vbNewLine)

            Fiscal_Data_Read_Print_Header_TextUserSection.Result = True
        End Function

        ''' <summary>
        ''' The device's VAT rates, a list whose entry N is VAT id N; entry 0 is unused.
        ''' </summary>
        Private Function Read_VAT_Rates(ByRef VAT_Rates As List(Of Fiscal_Data.VAT_Rate_Values)) As Integer
            Dim ReturnCode As Integer
            Dim Count As Byte
            Dim Flag As Byte
            Dim Rate As Byte

            ReturnCode = GalteDorFiscalUniversalDriver.GetVatRatesNum(Count)
            If ReturnCode <> 0 Then Return ReturnCode

            VAT_Rates = New List(Of Fiscal_Data.VAT_Rate_Values) From {New Fiscal_Data.VAT_Rate_Values}
            For Id As Integer = 1 To Count
                ReturnCode = GalteDorFiscalUniversalDriver.GetVatRate(CByte(Id), Flag, Rate)
                If ReturnCode <> 0 Then Return ReturnCode
                VAT_Rates.Add(New Fiscal_Data.VAT_Rate_Values With {.Rate = Rate, .Flags = CType(Flag, FiscalModule.Fiscal_Data.enm_VAT_Rate_Flag)})
            Next

            Return 0
        End Function

        Private Function Fiscal_Data_Read_Print_TaxRates_Master(ByVal Alert As Boolean, ByVal Verify As Boolean) As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Fiscal_Data_Read_Print_TaxRates_Master = mod_Exceptions.GetDefault

            ReturnCode = Read_VAT_Rates(Fiscal_Data.VAT_Rates)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Fiscal_Data_Read_Print_TaxRates_Master.Result = True
        End Function

        Private Function Fiscal_Data_Read_Print_TaxRates_Slave_VATRates(ByVal Verify As Boolean) As mod_Exceptions.ExaException
            Return Fiscal_Data_Read_Print_TaxRates_Master(False, Verify)
        End Function

        ''' <summary>
        ''' Fails when the device's VAT rates are no longer those in Fiscal_Data.VAT_Rates.
        ''' </summary>
        Private Function Fiscal_Data_Read_Print_TaxRates_Slave18to25_IsInControl(ByVal Verify As Boolean, ByVal Alert As Boolean) As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Dim Device_VAT_Rates As List(Of Fiscal_Data.VAT_Rate_Values) = Nothing
            Fiscal_Data_Read_Print_TaxRates_Slave18to25_IsInControl = mod_Exceptions.GetDefault

            ReturnCode = Read_VAT_Rates(Device_VAT_Rates)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Dim InControl As Boolean = (Device_VAT_Rates.Count = Fiscal_Data.VAT_Rates.Count)
            For I As Integer = 1 To Device_VAT_Rates.Count - 1
                If InControl AndAlso (Device_VAT_Rates(I).Rate <> Fiscal_Data.VAT_Rates(I).Rate OrElse Device_VAT_Rates(I).Flags <> Fiscal_Data.VAT_Rates(I).Flags) Then
                    InControl = False
                End If
            Next
            If InControl = False Then
                Fiscal_Data_Read_Print_TaxRates_Slave18to25_IsInControl.Description = "VAT_RATES_ARE_NOT_THE_DEVICE_VAT_RATES"
                Exit Function
            End If

            Fiscal_Data_Read_Print_TaxRates_Slave18to25_IsInControl.Result = True
        End Function

#End Region

#Region "Fiscal_Data_Write"

        Private Function Fiscal_Data_Write_Cashier_Last_Used_Name() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Fiscal_Data_Write_Cashier_Last_Used_Name = mod_Exceptions.GetDefault

            ReturnCode = GalteDorFiscalUniversalDriver.SetCashier(Name_Cashier)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Fiscal_Data_Write_Cashier_Last_Used_Name.Result = True
        End Function

        Private Function Fiscal_Data_Write_Fiscal_Bill_Number_or_Period_Type() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Fiscal_Data_Write_Fiscal_Bill_Number_or_Period_Type = mod_Exceptions.GetDefault

            ' The device numbers bills within periods of its own clock: SetDateTime sets it to now.
            ReturnCode = GalteDorFiscalUniversalDriver.SetDateTime(Date.Now)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Fiscal_Data_Write_Fiscal_Bill_Number_or_Period_Type.Result = True
        End Function

        Private Function Fiscal_Data_Write_Last_Bill_Print_Information_Last() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Dim RecordCount As Integer
            Dim RecordCount_Bytes As Integer
            Fiscal_Data_Write_Last_Bill_Print_Information_Last = mod_Exceptions.GetDefault

            ReturnCode = GalteDorFiscalUniversalDriver.GetJournalStorageInfo(1, RecordCount, RecordCount_Bytes)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            ' SendLineNumbers writes the journal lines printed up to the last bill.
            ReturnCode = GalteDorFiscalUniversalDriver.SendLineNumbers(1, RecordCount_Bytes)
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Fiscal_Data_Write_Last_Bill_Print_Information_Last.Result = True
        End Function

        ''' <summary>
        ''' Writes every user line of the header, an empty one where Header_UserSection has fewer.
        ''' </summary>
        Private Function Fiscal_Data_Write_Print_Header_TextUserSection() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Dim Lines() As String = Split(Fiscal_Data.Text_Header.Header_UserSection, vbNewLine)
            Fiscal_Data_Write_Print_Header_TextUserSection = mod_Exceptions.GetDefault

            For Line As Integer = 1 To Header_UserSection_Lines
                ReturnCode = GalteDorFiscalUniversalDriver.SendItemCommand(1, Line, If(Line <= Lines.Length, Lines(Line - 1), String.Empty), 0)
                If ReturnCode <> 0 Then Return Device_Error(ReturnCode)
            Next

            Fiscal_Data_Write_Print_Header_TextUserSection.Result = True
        End Function

        ''' <summary>
        ''' Sends the rates of Fiscal_Data.VAT_Rates, VAT id 1 first, tab-separated.
        ''' </summary>
        Private Function Fiscal_Data_Write_Print_TaxRates_Slave18to25_IsInControl() As mod_Exceptions.ExaException

            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Fiscal_Data_Write_Print_TaxRates_Slave18to25_IsInControl = mod_Exceptions.GetDefault

            ReturnCode = GalteDorFiscalUniversalDriver.SetVatTable(String.Join(vbTab, Fiscal_Data.VAT_Rates.Skip(1).Select(Function(VAT) Format_Point(VAT.Rate, 2, False))))
            If ReturnCode <> 0 Then Return Device_Error(ReturnCode)

            Fiscal_Data_Write_Print_TaxRates_Slave18to25_IsInControl.Result = True
        End Function

#End Region

    End Class

End Module
