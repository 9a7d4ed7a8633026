' Connects the host's fiscal-module interface to a fiscal printer by turning each interface call
' into calls on one z_Communication device object. Every nonzero device return code becomes an
' ExaException that carries the code and its GetErrorString text. Communication_Open must run
' first: it opens the link, initializes the printer, reads master tax rates and prepares the
' journal before Communication_IsOpen turns True. Bill_Compute prints the Bill and
' Bill_PaymentType contents as a receipt or invoice, and Balance prints X, Z and periodic reports,
' saving, exporting and clearing the journals after a Z. Fiscal_Data is the shared state: the
' constructor sets its layout limits and the printing methods cut text to them. Most public
' methods run under On Error Resume Next, so callers see outcomes only through the returned
' ExaException.
Imports Exa.OBERON.ApplicationEnvironment.OBERON.OBERONInterfaceInfo
Imports Exa.OBERON.Devices
Imports Exa.OBERON.Devices.Device
Imports Exa.OBERON.Devices.FiscalModule
Imports Exa.OBERON.Devices.FiscalModule.Driver_FiscalModule_UniversalInterface
Imports Exa.OBERON.Devices.Main

Imports Exa.Basic.Debug
Imports Exa.Basic.IO
Imports Exa.Basic.Exceptions
Imports Exa.Basic.Numerics
Imports Exa.Basic.Strings
Imports Exa.Basic.Timers

Imports Exa.Application

Partial Friend Module FiscalDriverModule

    Partial Public NotInheritable Class UniversalFiscalDriver
        Implements IOBERONInterface
        Implements IOBERONFiscalUniversalInterface
        Implements IDisposable

        ''' <summary>
        ''' Fixes the layout limits the other methods rely on before any call is made: a customer
        ''' display of 2 rows of 20 characters, 42-character item names and printer rows, and 3
        ''' decimals for unit prices. The device object created last is the single channel through
        ''' which every later device call of this class goes.
        ''' </summary>
        Sub New()
            Fiscal_Data.Fiscal_Const.Display_Rows = 2
            Fiscal_Data.Fiscal_Const.Display_Row_Lenght = 20
            Fiscal_Data.Fiscal_Const.Item_Name_Lenght = 42
            Fiscal_Data.Fiscal_Const.Printer_Row_Lenght = 42
            Fiscal_Data.Fiscal_Const.DecimalPlace_PriceUnit = 3
            Me.GalteDorFiscalUniversalDriver = New GarbeTia.GalteDorFiscalUniversalDriver.z_Communication()
        End Sub

#Region "IOBERONInterface"

        ''' <summary>
        ''' Identifies this driver to the host as the universal-driver fiscal interface type,
        ''' whatever device is configured.
        ''' </summary>
        Public ReadOnly Property OBERONInterface_Type() As Integer Implements IOBERONInterface.OBERONInterface_Type
            Get
                Return enmOBERON_Interface_Type.FiscalModuleUniversalDriver
            End Get
        End Property
        ''' <summary>
        ''' Constant identifier, independent of the settable Name_Device that is used in console
        ''' messages.
        ''' </summary>
        Public ReadOnly Property OBERONInterface_Name() As String Implements IOBERONInterface.OBERONInterface_Name
            Get
                Return "UniversalInterface" 'Do Not TranslateText
            End Get
        End Property
        ''' <summary>
        ''' Builds a multi-line text that starts with the interface name and has one labelled entry
        ''' per line. The last entry is added with Append instead of AppendLine, so the text does
        ''' not end with an empty line.
        ''' </summary>
        Public ReadOnly Property OBERONInterface_Description() As String Implements IOBERONInterface.OBERONInterface_Description
            Get
                Dim String_Builder As New System.Text.StringBuilder("IOBERONFiscalUniversalInterface")
                String_Builder.AppendLine()
                String_Builder.AppendLine("File Name = ")
                String_Builder.AppendLine("File Version/Build = ")
                String_Builder.AppendLine("Company Name = GalteDor - Software development company) - Montenegro")
                String_Builder.AppendLine("File Identification = GalteDor phisc.dev. for Fiscal Printer and  AF and AF+ for Bank-POS")
                String_Builder.AppendLine("Copyright Info = John Sample")
                String_Builder.AppendLine("Copyright © GalteDor - Software development company) - Montenegro")
                String_Builder.AppendLine("Date = August 2012")
                String_Builder.AppendLine("Description = Driver for life")
                String_Builder.Append("Logotip = ")
                Return String_Builder.ToString

            End Get
        End Property
        Public ReadOnly Property OBERONInterface_VersionDate() As Date Implements IOBERONInterface.OBERONInterface_VersionDate
            Get

                Return DateSerial(2013, 6, 3)
            End Get
        End Property
        ''' <summary>
        ''' No extra interface data is exposed, so callers always get Nothing.
        ''' </summary>
        Public ReadOnly Property OBERONInterface_Data() As Object Implements IOBERONInterface.OBERONInterface_Data
            Get
                Return Nothing
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Device object created in the constructor. All printing, reports, cash moves, display
        ''' output and journal work go through it. Each call returns 0 on success, and any other
        ''' code is described with GetErrorString.
        ''' </summary>
        Private GalteDorFiscalUniversalDriver As GarbeTia.GalteDorFiscalUniversalDriver.z_Communication

        ''' <summary>
        ''' Settings that supply VAT_Type for the VAT line of each item and Currency_Code, which
        ''' Bill_Compute compares with each payment row's currency.
        ''' </summary>
        Public Property _OBERON_ApplicationSettings() As New Driver_FiscalModule_UniversalInterface._OBERON_ApplicationSettings Implements IOBERONFiscalUniversalInterface._OBERON_ApplicationSettings
        Friend FiscalPrinter_SerialPort As SerialPort
        ''' <summary>
        ''' Items, texts and totals of the bill that Bill_Compute prints. The methods here only read
        ''' it and never clear it.
        ''' </summary>
        Public Property Bill() As New Fiscal_Bill Implements IOBERONFiscalUniversalInterface.Bill
        ''' <summary>
        ''' Reports that a bill needs no separate verification step before Bill_Compute is called.
        ''' </summary>
        Public ReadOnly Property Bill_Compute_IsNeeded_Verify() As Boolean Implements IOBERONFiscalUniversalInterface.Bill_Compute_IsNeeded_Verify
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Payment rows of the bill. Row 0 decides between invoice and sale receipt and sets how
        ''' many copies Bill_Compute prints. Each row becomes one Payment call unless Bill_Compute
        ''' skips it.
        ''' </summary>
        Public Property Bill_PaymentType() As New Fiscal_Bill_PaymentType Implements IOBERONFiscalUniversalInterface.Bill_PaymentType
        ''' <summary>
        ''' Cash deposits are always offered. Unlike withdrawals, they do not depend on the firmware
        ''' version.
        ''' </summary>
        Public ReadOnly Property Cash_In_IsSupport() As Boolean Implements IOBERONFiscalUniversalInterface.Cash_In_IsSupport
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Reads the device flags without verification to refresh Fiscal_Data.Firmware_Version,
        ''' then decides from that version text. A failed read gives False rather than an error.
        ''' </summary>
        Public ReadOnly Property Cash_Out_IsSupport() As Boolean Implements IOBERONFiscalUniversalInterface.Cash_Out_IsSupport
            Get
                Dim ex As mod_Exceptions.ExaException

                ex = Fiscal_Data_Read(enm_Fiscal_Data_Read.Fiscal_Data_Read_Flags, False)
                If ex.Result = False Then

                    Return False
                End If


                ' Takes 4 characters starting at index 18 of the firmware text and compares them
                ' as a number with 0.49. The text must be at least 22 characters long, or
                ' Substring throws. The number is read with its dot, whatever the current culture.
                If Decimal.Parse(Fiscal_Data.Firmware_Version.Substring(18, 4), System.Globalization.CultureInfo.InvariantCulture) >= 0.49 Then
                    ' For example, text holding 0.50 at that position gives 0.50 >= 0.49, so True;
                    ' 0.48 gives False.
                    Return True
                Else
                    Return False

                End If
            End Get
        End Property

        ''' <summary>
        ''' Payments through the cash interface are reported as not supported.
        ''' </summary>
        Public ReadOnly Property Cash_Payments_IsSupport() As Boolean Implements IOBERONFiscalUniversalInterface.Cash_Payments_IsSupport
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Communication settings object exposed to the host through the interface.
        ''' </summary>
        Public Property Communication() As New cls_Communication Implements IOBERONFiscalUniversalInterface.Communication
        '---------------------------
        Dim Communication_IsOpen_Member As Boolean = False

        ''' <summary>
        ''' True only after Communication_Open has run its steps, and False again after a successful
        ''' Communication_Close. The device methods in this class do not consult it before sending
        ''' commands.
        ''' </summary>
        Public ReadOnly Property Communication_IsOpen() As Boolean Implements IOBERONFiscalUniversalInterface.Communication_IsOpen
            Get
                Return Me.Communication_IsOpen_Member
            End Get
        End Property


        ''' <summary>
        ''' Shared device data: the layout constants set in the constructor, VAT rates, header and
        ''' footer texts, firmware version and the last printed text. Bill_Compute, Display_ShowText
        ''' and Print_NoFiscalDocument cut and pad their text to its constants.
        ''' </summary>
        Public Property Fiscal_Data() As New Fiscal_Data Implements IOBERONFiscalUniversalInterface.Fiscal_Data
        ''' <summary>
        ''' Fixed model value reported for every instance of this driver.
        ''' </summary>
        Public ReadOnly Property Fiscal_Module_Model() As enm_FiskalModule_Model Implements IOBERONFiscalUniversalInterface.Fiscal_Module_Model
            Get
                Return enm_FiskalModule_Model.AFplus_GalteDorUniversalInterface
            End Get
        End Property
        ''' <summary>
        ''' Backing field for Fiscal_Module_Name. It is also inserted into the not-supported
        ''' messages of the journal, payment-type and special-function methods.
        ''' </summary>
        Private _Fiscal_Module_Name As String
        Public ReadOnly Property Fiscal_Module_Name() As String Implements IOBERONFiscalUniversalInterface.Fiscal_Module_Name
            Get
                Return _Fiscal_Module_Name
            End Get
        End Property
        ''' <summary>
        ''' Printer settings object created with a Nothing argument. CashDrawer_Open reads its PIN
        ''' rule, and Print_NoFiscalDocument reads PaperFeedLines and refuses to print when this
        ''' property is Nothing.
        ''' </summary>
        Public Property Fiscal_Printer() As New FiscalPrinter.Driver_Common(Nothing) Implements IOBERONFiscalUniversalInterface.Fiscal_Printer
        ''' <summary>
        ''' Folder for journal saving. Bill_Compute saves the master journal after a receipt only
        ''' when this is set and not empty.
        ''' </summary>
        Public Property Journal_Path_OBERON_Data_System_Fiscal() As String Implements IOBERONFiscalUniversalInterface.Journal_Path_OBERON_Data_System_Fiscal
        ''' <summary>
        ''' Tells the host that the last bill can be read back from the journal.
        ''' </summary>
        Public ReadOnly Property Journal_ReadLastBill_IsSupport() As Boolean Implements IOBERONFiscalUniversalInterface.Journal_ReadLastBill_IsSupport
            Get
                Return True
            End Get
        End Property
        Public Property Name_Device() As String Implements IOBERONFiscalUniversalInterface.Name_Device
        ''' <summary>
        ''' Tells the host that free-text documents are supported; Print_NoFiscalDocument prints
        ''' them.
        ''' </summary>
        Public ReadOnly Property Print_NoFiscalDocument_IsSupport() As Boolean Implements IOBERONFiscalUniversalInterface.Print_NoFiscalDocument_IsSupport
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Cashier name that Bill_Compute prints after the bill name on one line, within the
        ''' printer row limit.
        ''' </summary>
        Public Property Name_Cashier() As String Implements IOBERONFiscalUniversalInterface.Name_Cashier


        ''' <summary>
        ''' Prints the report chosen by Type, waits until the printer reports state 1, and after a Z
        ''' report saves, exports and clears the device journals. The journal size is read before
        ''' the report, so the save after a Z uses the size from before it. Errors before or during
        ''' the report return with Result False. Journal steps after a Z only add warnings, and the
        ''' method then ends with Result True.
        ''' </summary>
        Public Function Balance(ByVal Type As Driver_Common.enm_Fiscal_Balance, Optional ByVal Date_Master As Date = Nothing, Optional ByVal Date_Slave As Date = Nothing, Optional ByVal BalanceDescription As String = "", Optional ByVal BalanceDescriptionAdditional As String = "") As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Balance

            ' Under On Error Resume Next a runtime error skips only the failing statement.
            ' Outcomes reach the caller solely through the explicit ReturnCode checks and the
            ' returned ExaException, which is why the marker forbids removing this line.
            On Error Resume Next 'Do Not Delete

            Dim ReturnCode As Integer
            Dim EX As mod_Exceptions.ExaException = mod_Exceptions.GetDefault
            Balance = mod_Exceptions.GetDefault
            With EX
                ' When the device object rejects the license, the method stops before any journal
                ' query or printing, with no error number set.
                If GalteDorFiscalUniversalDriver.isLicenceValid = False Then
                    .Result = False
                    .Description = "LICENSE_VALIDATION_ERROR"
                    Return mod_Exceptions.Get(EX)
                End If
            End With


            '--- get journal info to recognize if there is any bill cancelled or not not
            Dim RecordCount_Master As Integer = 0
            Dim RecordCount_Bytes_Master As Integer = 0
            ' Journal store 1 is queried for its record count and byte size. Only the byte size is
            ' used later, when it is passed to the journal save after a Z report.
            ReturnCode = GalteDorFiscalUniversalDriver.GetJournalStorageInfo(1, RecordCount_Master, RecordCount_Bytes_Master)
            If ReturnCode <> 0 Then
                With EX
                    .Result = False
                    .ErrNumber = ReturnCode
                    .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                    Return mod_Exceptions.Get(EX)
                End With
            End If


            '---  prepare
            Select Case Type
                ' X and Z reports both call EndOfDay, passing "0" for X and "1" for Z; any other
                ' handling is left to the device.
                Case Driver_Common.enm_Fiscal_Balance.X
                    StatusBar_Show("enm_Fiscal_Balance.X", 0, False)
                    Call mod_Debug.Console._Write("enm_Fiscal_Balance.X", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)
                    ReturnCode = GalteDorFiscalUniversalDriver.EndOfDay("0")
                    If ReturnCode <> 0 Then

                        EX.Result = False
                        EX.ErrNumber = ReturnCode
                        EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                        Return mod_Exceptions.Get(EX)
                    End If
                Case Driver_Common.enm_Fiscal_Balance.Z
                    StatusBar_Show("enm_Fiscal_Balance.Z", 0, False)
                    Call mod_Debug.Console._Write("enm_Fiscal_Balance.Z", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)
                    ReturnCode = GalteDorFiscalUniversalDriver.EndOfDay("1")
                    If ReturnCode <> 0 Then
                        With EX
                            .Result = False
                            .ErrNumber = ReturnCode
                            .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                            Return mod_Exceptions.Get(EX)
                        End With
                    End If
                Case Driver_Common.enm_Fiscal_Balance.Z_Interval_Date
                    StatusBar_Show("enm_Fiscal_Balance.Z_Interval_Date", 0, False)
                    Call mod_Debug.Console._Write("enm_Fiscal_Balance.Z_Interval_Date", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)

                    Dim sDate0 As String
                    Dim sDate1 As String
                    Dim Report_Format As Integer

                    ' Each bound is the date in yyyy-MM-dd form followed directly by a fixed time
                    ' with no separator, so the range runs from 09:00:00 on Date_Master to
                    ' 23:59:59 on Date_Slave. An omitted date formats as the default Date value.
                    sDate0 = Format(Date_Master, "yyyy-MM-dd") & "09:00:00"
                    sDate1 = Format(Date_Slave, "yyyy-MM-dd") & "23:59:59"
                    ' Report format 3 is used when IsBelgrade returns True, otherwise 2. The same
                    ' rule is repeated in the by-number report below.
                    If Me.IsBelgrade() Then
                        Report_Format = 3
                    Else
                        Report_Format = 2
                    End If
                    ReturnCode = GalteDorFiscalUniversalDriver.PrintReport(2, Report_Format, sDate0, sDate1)
                    If ReturnCode <> 0 Then
                        With EX
                            .Result = False
                            .ErrNumber = ReturnCode
                            .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                            Return mod_Exceptions.Get(EX)
                        End With
                    End If

                ' Uses the same date bounds as the date-interval case, but always with report
                ' format 1 and no IsBelgrade check.
                Case Driver_Common.enm_Fiscal_Balance.Z_Interval_Days
                    StatusBar_Show("enm_Fiscal_Balance.Z_Interval_Date", 0, False)
                    Call mod_Debug.Console._Write("enm_Fiscal_Balance.Z_Interval_Date", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)

                    Dim sDate0 As String
                    Dim sDate1 As String
                    sDate0 = Format(Date_Master, "yyyy-MM-dd") & "09:00:00"
                    sDate1 = Format(Date_Slave, "yyyy-MM-dd") & "23:59:59"

                    ReturnCode = GalteDorFiscalUniversalDriver.PrintReport(2, 1, sDate0, sDate1)
                    If ReturnCode <> 0 Then
                        With EX
                            .Result = False
                            .ErrNumber = ReturnCode
                            .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                            Return mod_Exceptions.Get(EX)
                        End With
                    End If

                ' BalanceDescription and BalanceDescriptionAdditional are passed unchanged as the
                ' two range bounds, as text, where the date cases pass formatted dates.
                Case Driver_Common.enm_Fiscal_Balance.PeriodicReportByNumbers
                    StatusBar_Show("enm_Fiscal_Balance.PeriodicReportByNumbers", 0, False)
                    Call mod_Debug.Console._Write("enm_Fiscal_Balance.PeriodicReportByNumbers", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)

                    Dim Report_Format As Integer

                    If Me.IsBelgrade() Then
                        Report_Format = 3
                    Else
                        Report_Format = 2
                    End If

                    ReturnCode = GalteDorFiscalUniversalDriver.PrintReport(1, Report_Format, BalanceDescription, BalanceDescriptionAdditional)  '1=by Z number, 2=short  3= business detailed 4=fiscal detailed
                    If ReturnCode <> 0 Then
                        With EX
                            .Result = False
                            .ErrNumber = ReturnCode
                            .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                            Return mod_Exceptions.Get(EX)
                        End With
                    End If

                ' Same call as the by-number report but fixed to format 1, whatever IsBelgrade
                ' returns.
                Case Driver_Common.enm_Fiscal_Balance.PeriodicReportByNumbers_ALL
                    StatusBar_Show("enm_Fiscal_Balance.PeriodicReportByNumbers", 0, False)
                    Call mod_Debug.Console._Write("enm_Fiscal_Balance.PeriodicReportByNumbers", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)

                    ReturnCode = GalteDorFiscalUniversalDriver.PrintReport(1, 1, BalanceDescription, BalanceDescriptionAdditional)
                    If ReturnCode <> 0 Then
                        With EX
                            .Result = False
                            .ErrNumber = ReturnCode
                            .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                            Return mod_Exceptions.Get(EX)
                        End With
                    End If
                ' An unknown Type returns error number 101 and a description without printing
                ' anything and without setting Result True.
                Case Else
                    Balance.Description = "TYPE of Balance in not in the case!"
                    Balance.ErrNumber = 101
                    Exit Function
            End Select

            ' Polls once a second after the report has started. Return code 207 from
            ' GetFiscalPrinterState is tolerated and polling continues, while any other nonzero
            ' code ends the method with an error. The loop ends only when deviceStateNumber reads
            ' 1.
            Do
                Pause(1000)

                ReturnCode = GalteDorFiscalUniversalDriver.GetFiscalPrinterState

                If ReturnCode <> 0 Then
                    If ReturnCode <> 207 Then
                        With EX
                            .Result = False
                            .ErrNumber = ReturnCode
                            .Description = "GetFiscalPrinterState error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                            Return mod_Exceptions.Get(EX)
                        End With
                    End If
                End If
            Loop Until GalteDorFiscalUniversalDriver.deviceStateNumber = 1


            ' Only a Z report touches the journals. The master journal is saved with the byte size
            ' read before the report, then the text and binary journals are exported and cleared
            ' in that order, so both exports come before either clear.
            If Type = Driver_Common.enm_Fiscal_Balance.Z Then
                EX = Journal_Master_Save_AT_SAVINGPATH(RecordCount_Bytes_Master)
                ' A failed save turns Balance into a warning, but the exports and clears below
                ' still run.
                If EX.Result = False Then
                    Balance.IsWarning = True
                    Balance.Description = TranslateText("Z_Report_Journal Device successfully done, but ") & " was unable to clear here! " & EX.Description
                End If

                StatusBar_Show("Export TXT journal", 0, False)
                ReturnCode = GalteDorFiscalUniversalDriver.ExportTxtJournal
                ' Each failing export or clear builds its text from Balance.Description so far,
                ' then Balance takes that warning. Messages therefore accumulate across the four
                ' steps instead of replacing each other.
                If ReturnCode <> 0 Then
                    EX.IsWarning = True
                    EX.Description = Balance.Description & "ExportTxtJournal error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                    Balance = mod_Exceptions.Get(EX)
                End If

                StatusBar_Show("Export BIN journal", 0, False)
                ReturnCode = GalteDorFiscalUniversalDriver.ExportBinJournal
                If ReturnCode <> 0 Then
                    EX.IsWarning = True
                    EX.Description = Balance.Description & "ExportBinJournal error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                    Balance = mod_Exceptions.Get(EX)
                End If

                StatusBar_Show("Clear journal", 0, False)
                ReturnCode = GalteDorFiscalUniversalDriver.ClearTxtJournal
                If ReturnCode <> 0 Then
                    EX.IsWarning = True
                    EX.Description = Balance.Description & "ClearTxtJournal error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                    Balance = mod_Exceptions.Get(EX)
                End If

                ReturnCode = GalteDorFiscalUniversalDriver.ClearBinJournal
                If ReturnCode <> 0 Then
                    EX.IsWarning = True
                    EX.Description = Balance.Description & "ClearBinJournal error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                    Balance = mod_Exceptions.Get(EX)
                End If
            End If

            ' Reached even after journal warnings, so a Z report whose exports failed still
            ' reports Result True with IsWarning set.
            Balance.Result = True
        End Function

        ''' <summary>
        ''' Prints the current Bill as one fiscal document. Payment row 0 decides between an invoice
        ''' and a sale receipt. The method then prints header text, the bill-name and cashier line,
        ''' each item with its VAT code and any discount adjustment, one payment per row and the
        ''' trailing texts, and closes the receipt. Counters, the journal save and copies after the
        ''' close only add warnings. Failures inside the receipt leave the block and reset the
        ''' printer; failures before the receipt opens return without a reset.
        ''' </summary>
        Public Function Bill_Compute() As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Bill_Compute
            ' Rate code handed to SaleItem for each item. It is passed to Print_VAT_Line as its
            ' last argument and is assigned nowhere else in this method.
            Dim VatRate As Short

            On Error Resume Next 'Do Not Delete

            Dim EX As mod_Exceptions.ExaException = mod_Exceptions.GetDefault
            Bill_Compute = mod_Exceptions.GetDefault

            With EX
                If GalteDorFiscalUniversalDriver.isLicenceValid = False Then
                    .Result = False
                    .Description = "LICENSE_VALIDATION_ERROR"
                    Return mod_Exceptions.Get(EX)
                End If
            End With

            ' The tax-rate slots are checked before any printing; a failure returns without
            ' opening a document.
            EX = Fiscal_Data_Read_Print_TaxRates_Slave18to25_IsInControl(False, False)
            If EX.Result = False Then
                Return mod_Exceptions.Get(EX)
            End If

            Dim Bill_Item As Fiscal_Bill.Fiscal_Bill_Item_Values
            Dim FPTv As Fiscal_Bill_PaymentType.BillPaymentType_Values
            Dim I As Integer

            FPTv = New Fiscal_Bill_PaymentType.BillPaymentType_Values
            ' Payment row 0 decides the document kind for the whole bill, whatever the other rows
            ' hold.
            EX = Me.Bill_PaymentType.Item_Read(0, FPTv)
            If EX.Result = False Then
                Return mod_Exceptions.Get(EX)
            End If
            ' VAT_Rate_ForInvoice
            If FPTv.Payment_Invoice = True Then
                Dim VAT_Rates_ForInvoice As Boolean = False
                ' An invoice needs at least one VAT rate whose Flags equal
                ' Enable_Sale_NoFiscal_NonChange. The search starts at index 1, so entry 0 is
                ' never considered; with Count 1 the loop does not run and the invoice is refused.
                For I = 1 To Fiscal_Data.VAT_Rates.Count - 1
                    If Fiscal_Data.VAT_Rates(I).Flags = FiscalModule.Fiscal_Data.enm_VAT_Rate_Flag.Enable_Sale_NoFiscal_NonChange Then
                        VAT_Rates_ForInvoice = True
                        Exit For
                    End If
                Next
                If VAT_Rates_ForInvoice = False Then
                    Return mod_Exceptions.Get("INVOICE_RECEIPT_VAT_RATE_NOT_EXISTS", EX, 0, mod_Exceptions.ExaException.enm_ExceptionTypes.[Error])
                End If
            End If

            '----------------------------------------------------------------------------------------------------
            Bill_Item = New Fiscal_Bill.Fiscal_Bill_Item_Values
            ' Item 0 is read early, so a bill whose first item is unreadable or marked No_Compute
            ' fails before the device opens a document. The item loop below checks every item
            ' again.
            EX = Me.Bill.Item_Read(0, Bill_Item)
            If EX.Result = False Then
                Return mod_Exceptions.Get("FISCAL_BILL_ITEM_INI_INKASIRANUTI", EX, 0, mod_Exceptions.ExaException.enm_ExceptionTypes.[Error])
            End If

            If Bill_Item.Item_Compute_Flag = enm_Item_Compute_Flag.No_Compute Then
                Return mod_Exceptions.Get("ITEM_HAS_NO_COMPUTE_FLAG: " & Bill_Item.Name & "!", 0)
            End If

            Dim PrintReport_Type As Boolean
            If Bill_Item.Item_Compute_Flag = enm_Item_Compute_Flag.Cash_Writeoff Then
                PrintReport_Type = False
            Else
                PrintReport_Type = True
            End If


            Dim ReturnCode As Integer
            Dim RecordCount_Master As Integer = 0
            Dim RecordCount_Bytes_Master As Integer = 0

            ' The journal byte size is taken before the receipt opens. This earlier size is what
            ' the journal save after EndFiscalReceipt receives.
            ReturnCode = GalteDorFiscalUniversalDriver.GetJournalStorageInfo(1, RecordCount_Master, RecordCount_Bytes_Master)
            If ReturnCode <> 0 Then
                EX.Result = False
                EX.ErrNumber = ReturnCode
                EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                Return mod_Exceptions.Get(EX)
            End If

            mod_Debug.Console._Write("C.REG.", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)


            ' Both opening calls get empty text. A failure here returns before the Do block, so no
            ' printer reset follows.
            If FPTv.Payment_Invoice = True Then
                ReturnCode = GalteDorFiscalUniversalDriver.BeginSimpleInvoice(String.Empty)
                If ReturnCode <> 0 Then
                    With EX
                        .Result = False
                        .ErrNumber = ReturnCode
                        .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                        Return mod_Exceptions.Get(EX)
                    End With
                End If
            Else
                'go here if no invoice
                ReturnCode = GalteDorFiscalUniversalDriver.BeginSaleReceipt(String.Empty)
                If ReturnCode <> 0 Then
                    With EX
                        .Result = False
                        .ErrNumber = ReturnCode
                        .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                        Return mod_Exceptions.Get(EX)
                    End With
                End If
            End If


            Do 'leaving this block with Exit Do resets the printer
                ' The block runs once. Bill_Compute.Result becomes True only on its last line, so
                ' any Exit Do leaves the GetDefault value in place for the reset check after the
                ' loop.
                If Fiscal_Data.Text_Header.Header_Additional_Complet <> Nothing AndAlso Fiscal_Data.Text_Header.Header_Additional_Complet.Length <> 0 Then
                    EX = Print_Lines(Fiscal_Data.Text_Header.Header_Additional_Complet)
                    If EX.Result = False Then
                        Bill_Compute = mod_Exceptions.Get(EX)
                        Exit Do
                    End If
                End If


                Dim PaymentData As String
                Dim PaymentData_Complet As String = String.Empty


                ' An empty bill name is replaced by a long run of one letter. The cut to the row
                ' limit below shortens it like any other text.
                If Me.Bill.Name = "" Then
                    PaymentData_Complet = "llllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllllll"
                Else
                    PaymentData_Complet = Bill.Name & "  "

                End If


                ' The cashier name gets the width that is left after the name part within
                ' Printer_Row_Lenght minus 3. With the 42-character rows set in the constructor
                ' and a 4-character bill name plus its 2 spaces, InsertSpace gets 42 - 3 - 6 = 33.
                PaymentData = PaymentData_Complet & InsertSpace(Name_Cashier, Fiscal_Data.Fiscal_Const.Printer_Row_Lenght - 3 - Len(PaymentData_Complet), True, " ")

                ' Whatever InsertSpace returns, the line is cut to 39 characters (42 - 3). A long
                ' bill name can therefore push the cashier name off the line.
                If Len(PaymentData) > (Fiscal_Data.Fiscal_Const.Printer_Row_Lenght - 3) Then
                    PaymentData = Left(PaymentData, Fiscal_Data.Fiscal_Const.Printer_Row_Lenght - 3)

                End If
                EX = Print_Lines(PaymentData)
                If EX.Result = False Then
                    Bill_Compute = mod_Exceptions.Get(EX)
                    Exit Do
                End If


                ' Printed after the name line, and again after Text_Before_Items, with message
                ' type 4 and empty text.
                ReturnCode = GalteDorFiscalUniversalDriver.PrintRecMessage(4, String.Empty)

                If ReturnCode <> 0 Then
                    With EX
                        .Result = False
                        .ErrNumber = ReturnCode
                        .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                    End With
                    Bill_Compute = mod_Exceptions.Get(EX)
                    Exit Do
                End If
                'Text Lines ----------------------------------------------------------------------------
                If Me.Bill.Text_Before_Items <> String.Empty Then
                    EX = Print_Lines(Me.Bill.Text_Before_Items)
                    If EX.Result = False Then
                        Bill_Compute = mod_Exceptions.Get(EX)
                        Exit Do
                    End If
                    ReturnCode = GalteDorFiscalUniversalDriver.PrintRecMessage(4, String.Empty)
                    If ReturnCode <> 0 Then
                        With EX
                            .Result = False
                            .ErrNumber = ReturnCode
                            .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                        End With
                        Bill_Compute = mod_Exceptions.Get(EX)
                        Exit Do
                    End If
                End If
                'Add Items ---------------------------------------------------------------------------------------------------
                Dim PriceString As String

                Dim PriceMain As String

                ' Items are sent in Bill order. Any failure here leaves the block, so the printer
                ' is reset.
                For I = 0 To Me.Bill.Item_Count - 1
                    PriceString = String.Empty


                    Bill_Item = New Fiscal_Bill.Fiscal_Bill_Item_Values
                    EX = Me.Bill.Item_Read(I, Bill_Item)
                    If EX.Result = False Then
                        Bill_Compute = mod_Exceptions.Get("FISCAL_BILL_ITEM_INI_INKASIRANUTI", EX, 0, mod_Exceptions.ExaException.enm_ExceptionTypes.[Error])
                        Exit Do
                    End If
                    If Bill_Item.Item_Compute_Flag = enm_Item_Compute_Flag.No_Compute Then
                        Bill_Compute = mod_Exceptions.Get("ITEM_HAS_NO_COMPUTE_FLAG: " & Bill_Item.Name & "!", 0)
                        Exit Do
                    End If

                    ' Print_VAT_Line receives the item's VAT percentage, the configured VAT_Type,
                    ' the returnable-package flag, the invoice flag and VatRate. On failure the
                    ' message names the item and its percentage.
                    EX = Print_VAT_Line(Fiscal_Data, Bill_Item.VAT_Rate, _OBERON_ApplicationSettings.VAT_Type, Bill_Item.ReturnablePackage, FPTv.Payment_Invoice, VatRate)
                    If EX.Result = False Then
                        Bill_Compute = mod_Exceptions.Get("PRICE_VAT_CODE %_SELECT_ERROR: " & Bill_Item.Name & ", VAT = " & Bill_Item.VAT_Rate & " %", EX, 0, mod_Exceptions.ExaException.enm_ExceptionTypes.[Error])
                        Exit Do
                    End If

                    ' Discount = Nothing compares the numeric discount with 0. With a discount,
                    ' only Cash_Receipt items send the undiscounted price, because their discount
                    ' is printed as a separate ItemAdjust line below; other items send the
                    ' discounted price. Prices are sent as absolute values formatted to 2
                    ' decimals.
                    If Bill_Item.Discount = Nothing Then
                        PriceMain = Format_Point(Math.Abs(Bill_Item.Price_WithVAT()), 2, False)


                    Else

                        If Bill_Item.Item_Compute_Flag = enm_Item_Compute_Flag.Cash_Receipt Then
                            PriceMain = Format_Point(Math.Abs(Bill_Item.Price_WithVAT_WithoutDiscount()), 2, False)

                        Else
                            PriceMain = Format_Point(Math.Abs(Bill_Item.Price_WithVAT()), 2, False)

                        End If

                    End If
                    Dim PriceUnit As String


                    ' The unit price follows the same rule with DecimalPlace_PriceUnit (3)
                    ' decimals. Each formatted text is parsed back with mod_Numerics.Val before
                    ' SaleItem, so the device receives the rounded value rather than the raw one.
                    If Bill_Item.Discount = Nothing Then
                        PriceUnit = Format_Point(Math.Abs(Bill_Item.Price_WithVAT_Unit), Fiscal_Data.Fiscal_Const.DecimalPlace_PriceUnit, False)

                    Else

                        If Bill_Item.Item_Compute_Flag = enm_Item_Compute_Flag.Cash_Receipt Then
                            PriceUnit = Format_Point(Math.Abs(Bill_Item.Price_WithVAT_Unit_WithoutDiscount()), Fiscal_Data.Fiscal_Const.DecimalPlace_PriceUnit, False)

                        Else
                            PriceUnit = Format_Point(Math.Abs(Bill_Item.Price_WithVAT_Unit), Fiscal_Data.Fiscal_Const.DecimalPlace_PriceUnit, False)

                        End If

                    End If

                    ' Cash_Writeoff and IncreaseReceipt items use SaleItem mode 3 with the amount
                    ' made positive. All other items use mode 1 with the amount signed as it is in
                    ' the bill.
                    If Bill_Item.Item_Compute_Flag = enm_Item_Compute_Flag.Cash_Writeoff Or Bill_Item.Item_Compute_Flag = enm_Item_Compute_Flag.IncreaseReceipt Then


                        mod_Debug.Console._Write("Control Receipt item Data", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)
                        ReturnCode = GalteDorFiscalUniversalDriver.SaleItem(3, Bill_Item.Name, mod_Numerics.Val(Of Decimal)(PriceMain), Math.Abs(Bill_Item.Amount), VatRate, mod_Numerics.Val(Of Decimal)(PriceUnit), Bill_Item.Unit, String.Empty, String.Empty)

                        If ReturnCode <> 0 Then

                            EX.Result = False
                            EX.ErrNumber = ReturnCode
                            EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                            Bill_Compute = mod_Exceptions.Get(EX)
                            Exit Do
                        End If
                    Else
                        mod_Debug.Console._Write("Test 1.21 Fiscal Bill Item Add  Msg handling", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)
                        ReturnCode = GalteDorFiscalUniversalDriver.SaleItem(1, Bill_Item.Name, mod_Numerics.Val(Of Decimal)(PriceMain), Bill_Item.Amount, VatRate, mod_Numerics.Val(Of Decimal)(PriceUnit), Bill_Item.Unit, String.Empty, String.Empty)

                        If ReturnCode <> 0 Then

                            EX.Result = False
                            EX.ErrNumber = ReturnCode
                            EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                            Bill_Compute = mod_Exceptions.Get(EX)
                            Exit Do
                        End If

                    End If

                    If EX.Result = False Then
                        Return mod_Exceptions.Get("FISCAL_BILL_ITEM_ADD_INKASIRANUTI : " & Bill_Item.Name & "!", EX, 0, mod_Exceptions.ExaException.enm_ExceptionTypes.[Error])
                    End If

                    ' The item notice is printed right after its sale line.
                    EX = Print_Lines(Bill_Item.Notice)
                    If EX.Result = False Then
                        Bill_Compute = mod_Exceptions.Get(EX)
                        Exit Do
                    End If


                    ' Only discounted Cash_Receipt items get the separate adjustment line, which
                    ' matches the undiscounted price sent for them above.
                    If Bill_Item.Item_Compute_Flag = enm_Item_Compute_Flag.Cash_Receipt And Bill_Item.Discount <> 0 Then
                        Dim RowText As String
                        Dim RowPrice As String
                        ' The adjustment text holds the discount percentage, the unit and the
                        ' discounted unit price with the decimals of unit prices.
                        RowText = Format_Point(Bill_Item.Discount, 2, False) & " %  " & Bill_Item.Unit & "  x" & Format_Point(Bill_Item.Price_WithVAT_Unit, Fiscal_Data.Fiscal_Const.DecimalPlace_PriceUnit, False)
                        ' The adjustment is the gap between the undiscounted and discounted price,
                        ' made positive and given 3 decimals. Example: 10.00 undiscounted and 9.00
                        ' discounted send 10.00 through SaleItem and 1.000 through ItemAdjust.
                        RowPrice = Format_Point(Math.Abs(Bill_Item.Price_WithVAT_WithoutDiscount - Bill_Item.Price_WithVAT), 3, False)


                        mod_Debug.Console._Write("Test 1.20 Fiscal Bill Item Discount Add  Msg Handling ", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)

                        ' ItemAdjust is called with mode 1 and a count of 1. Its error text names
                        ' the item instead of using the generic device message.
                        ReturnCode = GalteDorFiscalUniversalDriver.ItemAdjust(1, RowText, mod_Numerics.Val(Of Decimal)(RowPrice), 1, String.Empty, String.Empty)


                        If ReturnCode <> 0 Then

                            EX.Result = False
                            With EX
                                .ErrNumber = ReturnCode
                                .Description = "FISCAL_ITEM_ADD_AT_" & Bill_Item.Name & "_ERROR! -> " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                            End With
                            Bill_Compute = mod_Exceptions.Get(EX)
                            Exit Do
                        End If
                    End If
                Next I

                'Total - Suma -------------------
                Dim TotalString As String
                ' The bill total is formatted once, to 3 decimals, and sent unchanged with every
                ' Payment call.
                TotalString = Format_Point(Me.Bill.PriceValues.Price_Total, 3, False)


                For I = 0 To Me.Bill_PaymentType.Item_Count - 1
                    Dim PaymentType_Item As Fiscal_Bill_PaymentType.BillPaymentType_Values
                    PaymentType_Item = New Fiscal_Bill_PaymentType.BillPaymentType_Values()
                    EX = Me.Bill_PaymentType.Item_Read(I, PaymentType_Item)
                    If EX.Result = False Then
                        Bill_Compute = EX
                        Exit Do
                    End If
                    ' When the bill total is positive, rows with a negative price print nothing;
                    ' the empty Then branch skips them.
                    If Me.Bill.PriceValues.Price_Total > 0 And PaymentType_Item.Price < 0 Then
                    Else
                        Dim String_LocalCurrency As String
                        String_LocalCurrency = String.Empty
                        Dim SumToPayStr As String
                        ' With a single payment row the whole total is paid, or 0 when the total
                        ' is negative. With several rows, each row sends its own
                        ' Price_Default_Currency. Example: a total of 25.50 with one row sends
                        ' 25.500 as the amount.
                        If Me.Bill_PaymentType.Item_Count = 1 Then
                            'write remained values
                            If Me.Bill.PriceValues.Price_Total < 0 Then
                                SumToPayStr = Format_Point(0, 3, False)
                            Else
                                SumToPayStr = Format_Point(Me.Bill.PriceValues.Price_Total, 3, False)
                            End If
                        Else
                            SumToPayStr = Format_Point(PaymentType_Item.Price_Default_Currency, 3, False)
                        End If
                        Dim PaymentType_Name As String
                        PaymentType_Name = PaymentType_Item.Name
                        ' Payment names are cut to 25 characters before the device call.
                        If PaymentType_Name.Length > 25 Then
                            PaymentType_Name = Left(PaymentType_Name, 25)
                        End If

                        If PaymentType_Item.Currency <> _OBERON_ApplicationSettings.Currency_Code Then
                            String_LocalCurrency = Format_Point(PaymentType_Item.Price, 2, False)
                            String_LocalCurrency = InsertSpace(String_LocalCurrency, 8, False, " ")
                            If PaymentType_Item.Compute_Mode = Fiscal_Bill_PaymentType.enumBill_Compute_Mode.RoundOnly_CurrencyPayment Then
                                String_LocalCurrency = String_LocalCurrency & "      "
                            Else
                                String_LocalCurrency = String_LocalCurrency & " " & PaymentType_Item.Currency
                            End If
                            If PaymentType_Item.Compute_Mode = Fiscal_Bill_PaymentType.enumBill_Compute_Mode.RoundOnly_CurrencyPayment Then
                                String_LocalCurrency = String_LocalCurrency & "  x"
                                String_LocalCurrency = String_LocalCurrency & Format_Point(PaymentType_Item.Currency_Amout, 0, False) & "  " & PaymentType_Item.Currency & " = "
                                String_LocalCurrency = String_LocalCurrency & Format_Point(PaymentType_Item.Currency_ExchangeRate, 2, False) & " " & _OBERON_ApplicationSettings.Currency_Code
                            Else
                                String_LocalCurrency = String_LocalCurrency & "    x"
                                String_LocalCurrency = String_LocalCurrency & Format_Point(PaymentType_Item.Currency_Amout, 0, False) & " " & _OBERON_ApplicationSettings.Currency_Code & " = "
                                String_LocalCurrency = String_LocalCurrency & Format_Point(PaymentType_Item.Currency_ExchangeRate, 4, False) & " " & PaymentType_Item.Currency
                            End If
                        End If

                        mod_Debug.Console._Write("Fiscal Invoice Receipt payment", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)
                        ' Payment receives the bill total, this row's amount, the row's
                        ' means-of-payment number and its name.
                        ReturnCode = GalteDorFiscalUniversalDriver.Payment(mod_Numerics.Val(Of Decimal)(TotalString), _
                                                                       mod_Numerics.Val(Of Decimal)(SumToPayStr), _
                                                                       PaymentType_Item.MeansOfPayment_Number, _
                                                                       PaymentType_Name, String.Empty, String.Empty)

                        If ReturnCode <> 0 Then
                            EX.Result = False
                            EX.ErrNumber = ReturnCode
                            EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                            Bill_Compute = mod_Exceptions.Get(EX)
                            Exit Do
                        End If
                    End If
                Next I


                '------------------------------------------------------------------------------------------------

                If Len(Me.Bill.Text_After_Items) <> 0 Then
                    EX = Print_Lines(Me.Bill.Text_After_Items)
                    If EX.Result = False Then
                        Bill_Compute = mod_Exceptions.Get(EX)
                        Exit Do
                    End If
                End If


                If Len(Fiscal_Data.Text_Footer.Footer_Complet) <> 0 Then
                    EX = Print_Lines(Fiscal_Data.Text_Footer.Footer_Complet)
                    If EX.Result = False Then
                        Bill_Compute = mod_Exceptions.Get(EX)
                        Exit Do
                    End If
                End If

                ' The additional footer is trimmed before the check, so one made only of spaces is
                ' skipped. The two texts above print whenever they are not empty.
                If Trim(Fiscal_Data.Text_Footer.Footer_Additional_Complet) <> "" Then
                    EX = Print_Lines(Fiscal_Data.Text_Footer.Footer_Additional_Complet)
                    If EX.Result = False Then
                        Bill_Compute = mod_Exceptions.Get(EX)
                        Exit Do
                    End If
                End If

                mod_Debug.Console._Write("Fiscal BILL Complete Print and Control Receipt", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)
                ' Closing the receipt is the last step that can fail the bill. Everything after it
                ' only adds warnings to a receipt that is already closed.
                ReturnCode = GalteDorFiscalUniversalDriver.EndFiscalReceipt(True)
                If ReturnCode <> 0 Then
                    EX.Result = False
                    EX.ErrNumber = ReturnCode
                    EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                    Bill_Compute = mod_Exceptions.Get(EX)
                    Exit Do

                End If


                ' Counters are read again with the first flag True and no verification. A failure
                ' is appended to the description as a warning.
                EX = Fiscal_Data_Read_Counters(True, False)
                If EX.Result = False Then
                    Bill_Compute.IsWarning = True
                    Bill_Compute.Description = Bill_Compute.Description & vbNewLine & EX.GetFullDescription
                End If

                ' The size passed here was read before the receipt began. A failed save adds a
                ' warning and the receipt still counts as done.
                If Journal_Path_OBERON_Data_System_Fiscal <> Nothing Then
                    If Len(Journal_Path_OBERON_Data_System_Fiscal) <> 0 Then
                        EX = Journal_Master_Save_AT_SAVINGPATH(RecordCount_Bytes_Master)
                        If EX.Result = False Then
                            Bill_Compute.IsWarning = True
                            Bill_Compute.Description = Bill_Compute.Description & "JOURNAL_MASTER_NOT_EXPORTED_ERROR: " & EX.Description
                        End If
                    End If
                End If

                'Print BILL Copy 
                Dim Bill_PaymentType_Item As Fiscal_Bill_PaymentType.BillPaymentType_Values
                Bill_PaymentType_Item = New Fiscal_Bill_PaymentType.BillPaymentType_Values()
                ' Payment row 0 is read again for its copy count; Print_Copies = Nothing means 0,
                ' so no copies are printed. Each copy reprints the last document through
                ' Print_Document_Copy, and the first failure stops further copies with a warning.
                EX = Me.Bill_PaymentType.Item_Read(0, Bill_PaymentType_Item)
                If EX.Result = True Then
                    If Bill_PaymentType_Item.Print_Copies <> Nothing Then
                        Dim Copy_I As Byte
                        For Copy_I = 1 To Bill_PaymentType_Item.Print_Copies
                            EX = Print_Document_Copy(Driver_Common.enm_Fiskal_Document_Copy.Last, Nothing, 0, 0)
                            If EX.Result = False Then
                                Bill_Compute.IsWarning = True
                                Bill_Compute.Description = Bill_Compute.Description & "PRINT_BILL_COPY_NOT_SUCCESS  " & EX.Description
                                Exit For
                            End If
                        Next
                    End If
                End If

                Bill_Compute.Result = True
            Loop While False

            ' Runs only when the block was left early. A failed reset is appended to the existing
            ' error text as a warning, so the original error stays first.
            If Bill_Compute.Result = False Then
                ReturnCode = GalteDorFiscalUniversalDriver.ResetPrinter
                If ReturnCode <> 0 Then

                    EX.Result = False
                    EX.ErrNumber = ReturnCode
                    Bill_Compute.IsWarning = True

                    Bill_Compute.Description = Bill_Compute.Description & "ResetPrinter error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)

                End If
            End If
        End Function
        ''' <summary>
        ''' Records a cash deposit on the device. After the license check, the device object's
        ''' communication handle (as text), Money_Value and _Description are passed to CashIn.
        ''' Result is True only when CashIn returns 0.
        ''' </summary>
        Public Function Cash_In(ByVal _Money As Byte, ByVal _Currency As String, ByVal Money_Value As Double, ByVal _Description As String) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Cash_In

            On Error Resume Next 'Do Not Delete
            Dim EX As mod_Exceptions.ExaException = mod_Exceptions.GetDefault
            Dim ReturnCode As Integer
            Cash_In = mod_Exceptions.GetDefault


            With EX
                If GalteDorFiscalUniversalDriver.isLicenceValid = False Then
                    .Result = False
                    .Description = "LICENSE_VALIDATION_ERROR"
                    Return mod_Exceptions.Get(EX)
                End If
            End With


            mod_Debug.Console._Write("Begin Cash_In", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)
            ReturnCode = GalteDorFiscalUniversalDriver.CashIn(GalteDorFiscalUniversalDriver.communicationHandle.ToString, Money_Value, _Description)

            If ReturnCode <> 0 Then
                With EX
                    .Result = False
                    .ErrNumber = ReturnCode
                    .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                    Return mod_Exceptions.Get(EX)
                End With
            End If

            Cash_In.Result = True
        End Function
        ''' <summary>
        ''' Same sequence as Cash_In but through CashOut. Cash_Out_IsSupport tells callers whether
        ''' the firmware accepts withdrawals; this method does not check that itself.
        ''' </summary>
        Public Function Cash_Out(ByVal _Money As Byte, ByVal _Currency As String, ByVal Money_Value As Double, ByVal _Description As String) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Cash_Out

            On Error Resume Next 'Do Not Delete
            Dim EX As mod_Exceptions.ExaException = mod_Exceptions.GetDefault
            Dim ReturnCode As Integer
            Cash_Out = mod_Exceptions.GetDefault


            With EX
                If GalteDorFiscalUniversalDriver.isLicenceValid = False Then
                    .Result = False
                    .Description = "LICENSE_VALIDATION_ERROR"
                    Return mod_Exceptions.Get(EX)
                End If
            End With


            mod_Debug.Console._Write("Begin Cash_Out", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)
            ReturnCode = GalteDorFiscalUniversalDriver.CashOut(GalteDorFiscalUniversalDriver.communicationHandle.ToString, Money_Value, _Description)

            If ReturnCode <> 0 Then

                With EX
                    .Result = False
                    .ErrNumber = ReturnCode
                    .Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                    Return mod_Exceptions.Get(EX)
                End With
            End If

            Cash_Out.Result = True
        End Function

        ''' <summary>
        ''' Opens the cash drawer with a PIN level taken from the printer settings: 2 when
        ''' CashDrawer_CanOpen_PIN requires the operator or administrator PIN, 1 otherwise. Unlike
        ''' the cash and bill methods, it does not check the license first.
        ''' </summary>
        Public Function CashDrawer_Open(ByVal Verify As Boolean) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.CashDrawer_Open

            On Error Resume Next 'Do Not Delete

            Dim EX As mod_Exceptions.ExaException = mod_Exceptions.GetDefault
            Dim ReturnCode As Integer
            CashDrawer_Open = mod_Exceptions.GetDefault


            mod_Debug.Console._Write("CashDrawer_Open", Nothing, String.Empty, Name_Device, cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)
            Dim CashierPIN As Byte

            If Fiscal_Printer.CashDrawer_CanOpen_PIN = FiscalPrinter.Driver_Common.enum_CashDrawer_CanOpen_PIN.Operator_Administrator_PIN Then
                CashierPIN = 2
            Else
                CashierPIN = 1
            End If

            ReturnCode = GalteDorFiscalUniversalDriver.CashDraverOpen(CashierPIN)
            If ReturnCode <> 0 Then
                EX.Result = False
                EX.ErrNumber = ReturnCode
                EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                Return mod_Exceptions.Get(EX)
            Else
                CashDrawer_Open.Result = True
            End If

        End Function
        ''' <summary>
        ''' Closes the link through Communication_Close_Private. Communication_IsOpen is cleared
        ''' only on success, so a failed close leaves it True.
        ''' </summary>
        Public Function Communication_Close() As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Communication_Close

            On Error Resume Next  'Do Not Delete

            Dim EX As mod_Exceptions.ExaException = mod_Exceptions.GetDefault
            Communication_Close = mod_Exceptions.GetDefault

            Call mod_Debug.Console._Write("Communication_Close", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)

            EX = Communication_Close_Private()
            If EX.Result = False Then
                Return mod_Exceptions.Get(EX)
            End If

            Me.Communication_IsOpen_Member = False

            Communication_Close.Result = True
        End Function
        ''' <summary>
        ''' Opens the link and initializes the printer; if either step fails, an error is returned
        ''' and Communication_IsOpen keeps its value. Reading master tax rates and preparing the
        ''' journal come next. Their failures only become warnings, and a later warning replaces an
        ''' earlier one. The flag turns True once these steps have run.
        ''' </summary>
        Public Function Communication_Open() As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Communication_Open

            On Error Resume Next 'Do Not Delete

            Dim EX As mod_Exceptions.ExaException = mod_Exceptions.GetDefault
            Communication_Open = mod_Exceptions.GetDefault


            Call mod_Debug.Console._Write("Communication_Open", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)

            EX = Communication_Open_Private()
            If EX.Result = False Then
                Return mod_Exceptions.Get(EX)
            End If

            EX = Fiscal_Printer_Initialize()
            If EX.Result = False Then
                Return mod_Exceptions.Get(EX)
            End If


            Call mod_Debug.Console._Write("Fiscal_Printer_Reset", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)

            ' Tax rates are read with Verify True here, unlike the unverified reads in
            ' Bill_Compute and Cash_Out_IsSupport.
            EX = Fiscal_Data_Read(enm_Fiscal_Data_Read.Print_TaxRates_Master, True)
            If EX.Result = False Then
                Communication_Open = mod_Exceptions.Get(EX)
                Communication_Open.IsWarning = True
            End If

            EX = Journal_Master_Initialize()
            If EX.Result = False Then
                Communication_Open = mod_Exceptions.Get(EX)
                Communication_Open.IsWarning = True
            End If

            '----------------------
            Me.Communication_IsOpen_Member = True

            Communication_Open.Result = True
        End Function
        ''' <summary>
        ''' Clears the customer display, then writes each row from column 1. Each row is cut to
        ''' Display_Row_Lenght and passed to InsertSpace with that width. Example: with 20-character
        ''' rows, a 25-character first row keeps its first 20 characters and logs a warning.
        ''' </summary>
        Public Function Display_ShowText(ByVal FirstRow As String, ByVal SecondRow As String) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Display_ShowText

            On Error Resume Next 'Do Not Delete


            Dim EX As mod_Exceptions.ExaException = mod_Exceptions.GetDefault
            Dim ReturnCode As Integer
            Display_ShowText = mod_Exceptions.GetDefault

            '-------- Display clear
            ReturnCode = GalteDorFiscalUniversalDriver.ClearDisplay(0)
            If ReturnCode <> 0 Then
                EX.Result = False
                EX.ErrNumber = ReturnCode
                EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                Return mod_Exceptions.Get(EX)
            End If

            '----------- Display 1
            If String.IsNullOrEmpty(FirstRow) Then
                FirstRow = String.Empty
            Else
                If FirstRow.Length > Fiscal_Data.Fiscal_Const.Display_Row_Lenght Then
                    FirstRow = FirstRow.Substring(0, Fiscal_Data.Fiscal_Const.Display_Row_Lenght)
                    mod_Debug.Console._Write("STRING_IS_TO_bIG_FOR_DISPLAY: ", FirstRow, "MS_ERROR_HIGH1", Name_Device, cls_Console.enm_MessageTypes.Warning, cls_Console.enm_CategoryTypes.FiscalModule)
                End If
            End If


            FirstRow = InsertSpace(FirstRow, Fiscal_Data.Fiscal_Const.Display_Row_Lenght, True, " ")
            ReturnCode = GalteDorFiscalUniversalDriver.DisplayTextAt(1, 1, FirstRow)
            If ReturnCode <> 0 Then
                EX.Result = False
                EX.ErrNumber = ReturnCode
                EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                Return mod_Exceptions.Get(EX)
            End If

            ' A one-row display stops after row 1 by throwing. With the 2 rows set in the
            ' constructor, this branch is not taken.
            If Fiscal_Data.Fiscal_Const.Display_Rows = 1 Then
                mod_Exceptions.Throw("TWO_ROWS_NOT_SUPPORTED_BY_THIS_MODULE", 0)

                Exit Function
            End If


            '----------- Display 2
            If String.IsNullOrEmpty(SecondRow) Then
                SecondRow = String.Empty
            Else
                If Len(SecondRow) > Fiscal_Data.Fiscal_Const.Display_Row_Lenght Then
                    SecondRow = SecondRow.Substring(0, Fiscal_Data.Fiscal_Const.Display_Row_Lenght)
                    Call mod_Debug.Console._Write("STRING_IS_TO_bIG_FOR_DISPLAY: ", SecondRow, "String too long!", Name_Device, cls_Console.enm_MessageTypes.Warning, cls_Console.enm_CategoryTypes.FiscalModule)
                End If
            End If


            SecondRow = InsertSpace(SecondRow, Fiscal_Data.Fiscal_Const.Display_Row_Lenght, True, " ")

            ReturnCode = GalteDorFiscalUniversalDriver.DisplayTextAt(2, 1, SecondRow)
            If ReturnCode <> 0 Then
                EX.Result = False
                EX.ErrNumber = ReturnCode
                EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                Return mod_Exceptions.Get(EX)
            End If

            Display_ShowText.Result = True
        End Function

        ''' <summary>
        ''' Sends one read kind to its reader. A failing reader makes the whole call fail, and a
        ''' successful reader's warning is passed on; otherwise Result becomes True. Unknown kinds
        ''' throw a not-implemented message and return without Result True.
        ''' </summary>
        Public Function Fiscal_Data_Read(ByVal Fiscal_Data_Read_Type As enm_Fiscal_Data_Read, Optional ByVal Verify As Boolean = False) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Fiscal_Data_Read

            On Error Resume Next 'Do Not Delete

            Fiscal_Data_Read = mod_Exceptions.GetDefault
            Dim EX As mod_Exceptions.ExaException

            Select Case Fiscal_Data_Read_Type
                Case enm_Fiscal_Data_Read.Fiscal_Data_Read_PrintServiceInformation
                    EX = Fiscal_Data_Read_PrintServiceInformation()
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    Else
                        If EX.IsWarning = True Then
                            Fiscal_Data_Read = mod_Exceptions.Get(EX)
                        End If
                    End If
                Case enm_Fiscal_Data_Read.Fiscal_Data_Read_Flags
                    EX = Fiscal_Data_Read_Flags()
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    Else
                        If EX.IsWarning = True Then
                            Fiscal_Data_Read = mod_Exceptions.Get(EX)
                        End If
                    End If
                ' All reads counters and then device information, both with the caller's Verify.
                ' Warnings from these two are not passed on; only their failures are.
                Case enm_Fiscal_Data_Read.All
                    EX = Fiscal_Data_Read_Counters(False, Verify)
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    End If
                    EX = Fiscal_Data_Read_DeviceInformation(Verify)
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    End If
                Case enm_Fiscal_Data_Read.All_Text
                    EX = Fiscal_Data_Read_All_Text()
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    Else
                        If EX.IsWarning = True Then
                            Fiscal_Data_Read = mod_Exceptions.Get(EX)
                        End If
                    End If
                Case enm_Fiscal_Data_Read.Print_Position_and_Fonts
                    EX = Fiscal_Data_Read_Print_Position_and_Fonts(Verify)
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    Else
                        If EX.IsWarning = True Then
                            Fiscal_Data_Read = mod_Exceptions.Get(EX)
                        End If
                    End If

                Case enm_Fiscal_Data_Read.Print_Header_TextUserSection
                    EX = Fiscal_Data_Read_Print_Header_TextUserSection(Verify)
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    Else
                        If EX.IsWarning = True Then
                            Fiscal_Data_Read = mod_Exceptions.Get(EX)
                        End If
                    End If

                ' Both master tax-rate kinds use the same reader, always with the first flag
                ' False.
                Case enm_Fiscal_Data_Read.Print_TaxRates_Master, enm_Fiscal_Data_Read.Print_TaxRates_Master101_Alert
                    EX = Fiscal_Data_Read_Print_TaxRates_Master(False, Verify)
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    Else
                        If EX.IsWarning = True Then
                            Fiscal_Data_Read = mod_Exceptions.Get(EX)
                        End If
                    End If

                Case enm_Fiscal_Data_Read.Print_TaxRates_Slave_VATRates
                    EX = Fiscal_Data_Read_Print_TaxRates_Slave_VATRates(Verify)
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    Else
                        If EX.IsWarning = True Then
                            Fiscal_Data_Read = mod_Exceptions.Get(EX)
                        End If
                    End If
                Case enm_Fiscal_Data_Read.Print_TaxRates_Slave18to25_IsInControl
                    ' Verify is passed as the first flag here; Bill_Compute calls the same reader
                    ' with both flags False.
                    EX = Fiscal_Data_Read_Print_TaxRates_Slave18to25_IsInControl(Verify, False)
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    Else
                        If EX.IsWarning = True Then
                            Fiscal_Data_Read = mod_Exceptions.Get(EX)
                        End If
                    End If
                Case Else
                    Fiscal_Data_Read.Description = "TYPE_IS_NOT_IMPLEMENTED_IN_THIS_MODULE_ERROR_MESSAGE_TEMPLAT"
                    mod_Exceptions.Throw(Fiscal_Data_Read.Description, 0)
                    Exit Function
            End Select

            Fiscal_Data_Read.Result = True
        End Function
        ''' <summary>
        ''' Sends one write kind to its writer with the same handling as Fiscal_Data_Read. A failure
        ''' returns the error, a warning is passed on, and unknown kinds throw and return without
        ''' Result True.
        ''' </summary>
        Public Function Fiscal_Data_Write(ByVal Fiscal_Data_Write_Type As enm_Fiscal_Data_Write) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Fiscal_Data_Write

            On Error Resume Next 'Do Not Delete

            Fiscal_Data_Write = mod_Exceptions.GetDefault
            Dim EX As mod_Exceptions.ExaException

            Select Case Fiscal_Data_Write_Type
                Case enm_Fiscal_Data_Write.Cashier_Last_Used_Name
                    EX = Fiscal_Data_Write_Cashier_Last_Used_Name()
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    End If
                    If EX.IsWarning = True Then
                        Fiscal_Data_Write = mod_Exceptions.Get(EX)
                    End If
                Case enm_Fiscal_Data_Write.Fiscal_Bill_Number_or_Period_Type
                    EX = Fiscal_Data_Write_Fiscal_Bill_Number_or_Period_Type()
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    End If
                    If EX.IsWarning = True Then
                        Fiscal_Data_Write = mod_Exceptions.Get(EX)
                    End If
                Case enm_Fiscal_Data_Write.Last_Bill_Print_Information_Last
                    EX = Fiscal_Data_Write_Last_Bill_Print_Information_Last()
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    Else
                        If EX.IsWarning = True Then
                            Fiscal_Data_Write = mod_Exceptions.Get(EX)
                        End If
                    End If
                Case enm_Fiscal_Data_Write.Print_Header_TextUserSection
                    EX = Fiscal_Data_Write_Print_Header_TextUserSection()
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    Else
                        If EX.IsWarning = True Then
                            Fiscal_Data_Write = mod_Exceptions.Get(EX)
                        End If
                    End If
                Case enm_Fiscal_Data_Write.Print_TaxRates_Slave18to25_IsInControl
                    EX = Fiscal_Data_Write_Print_TaxRates_Slave18to25_IsInControl()
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    Else
                        If EX.IsWarning = True Then
                            Fiscal_Data_Write = mod_Exceptions.Get(EX)
                        End If
                    End If
                Case Else
                    Fiscal_Data_Write.Description = "TYPE_IS_NOT_SUPPORT_BY_MODULE_ERROR_MESSAGE_TEMPLAT"
                    mod_Exceptions.Throw(Fiscal_Data_Write.Description, 0)
                    Exit Function
            End Select

            Fiscal_Data_Write.Result = True
        End Function
        ''' <summary>
        ''' Payment types cannot be written to this device. The method returns an ErrorInfo with
        ''' number 9150 and never sets Result True.
        ''' </summary>
        Public Function Fiscal_Data_Write_PaymentType(ByVal Fiscal_Bill_PaymentType As Fiscal_Bill_PaymentType) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Fiscal_Data_Write_PaymentType

            On Error Resume Next 'Do Not Delete

            Fiscal_Data_Write_PaymentType = mod_Exceptions.GetDefault

            Fiscal_Data_Write_PaymentType.ExceptionType = mod_Exceptions.ExaException.enm_ExceptionTypes.ErrorInfo

            Fiscal_Data_Write_PaymentType.Description = "This function is not supported by the " & Fiscal_Module_Name & " device. Bill_PaymentType.Save is not implemented!"
            Fiscal_Data_Write_PaymentType.ErrNumber = 9150

        End Function
        ''' <summary>
        ''' Only FiscalInspection_Check is handled. It asks the device for a pending inspection
        ''' request, and a nonzero answer is sent straight back through InspectionRequest_Affirm. A
        ''' zero answer needs no action and still gives Result True. Any other function number
        ''' throws a not-supported message.
        ''' </summary>
        Public Function Fiscal_Functions_Special(ByVal Function_Type As Integer, ByRef Lines As String) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Fiscal_Functions_Special

            On Error Resume Next 'Do Not Delete

            Dim EX As mod_Exceptions.ExaException = mod_Exceptions.GetDefault
            Fiscal_Functions_Special = mod_Exceptions.GetDefault

            Select Case Function_Type
                Case enmFiscalFunctions.FiscalInspection_Check
                    Dim ReturnCode As Integer
                    Dim FiscalInspection_Check_Result As Integer
                    ReturnCode = GalteDorFiscalUniversalDriver.InspectionRequest_Get(FiscalInspection_Check_Result)
                    If ReturnCode <> 0 Then
                        EX.Result = False
                        EX.ErrNumber = ReturnCode
                        EX.Description = "InspectionRequest_Get error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                        Return mod_Exceptions.Get(EX)
                    End If
                    If FiscalInspection_Check_Result <> 0 Then
                        Call mod_Debug.Console._Write("Inspection_Affirm Required", Nothing, String.Empty, Name_Device, cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)
                        ReturnCode = GalteDorFiscalUniversalDriver.InspectionRequest_Affirm(FiscalInspection_Check_Result)
                        If ReturnCode <> 0 Then
                            EX.Result = False
                            EX.ErrNumber = ReturnCode
                            EX.Description = "InspectionRequest_Affirm error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                            Return mod_Exceptions.Get(EX)
                        End If
                    End If

                Case Else
                    Fiscal_Functions_Special.ExceptionType = mod_Exceptions.ExaException.enm_ExceptionTypes.ErrorInfo
                    Fiscal_Functions_Special.Description = "This function is not supported by the " & Fiscal_Module_Name & " module. Function: " & Function_Type & "!"
                    mod_Exceptions.Throw(Fiscal_Functions_Special.Description, 0)
                    Exit Function
            End Select

            Fiscal_Functions_Special.Result = True
        End Function
        ''' <summary>
        ''' Journal opening is not offered. The method returns an ErrorInfo naming the module, with
        ''' no On Error handling and no device call.
        ''' </summary>
        Public Function Journal_Master_Open(Optional ByVal StatusBar_Action As Driver_Common.dg_Status_Action = Nothing) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Journal_Master_Open

            Dim RESULT As mod_Exceptions.ExaException = mod_Exceptions.GetDefault

            RESULT.ExceptionType = mod_Exceptions.ExaException.enm_ExceptionTypes.ErrorInfo
            RESULT.Description = "The function Journal_Master_Open is not supported by the " & _Fiscal_Module_Name & " module."

            Return RESULT
        End Function
        ''' <summary>
        ''' Same not-supported answer as Journal_Master_Open, for journal reading.
        ''' </summary>
        Public Function Journal_Master_Read(Optional ByVal StatusBar_Action As Driver_Common.dg_Status_Action = Nothing) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Journal_Master_Read

            Dim RESULT As mod_Exceptions.ExaException = mod_Exceptions.GetDefault

            RESULT.ExceptionType = mod_Exceptions.ExaException.enm_ExceptionTypes.ErrorInfo
            RESULT.Description = "The function Journal_Master_Read is not supported by the " & _Fiscal_Module_Name & " module."

            Return RESULT
        End Function
        ''' <summary>
        ''' Prints a copy of an earlier document according to CopyNumber. The interval and Z-number
        ''' kinds pass thestartdate on to Print_Document_Copy_At_Time_Interval.
        ''' </summary>
        Public Function Print_Document_Copy(ByVal CopyNumber As Driver_Common.enm_Fiskal_Document_Copy, Optional ByVal Date_Time As Date = Nothing, Optional ByVal thestartdate As Long = 0, Optional ByVal thestartnumber As Long = 0) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Print_Document_Copy

            On Error Resume Next 'Do Not Delete

            Dim EX As mod_Exceptions.ExaException = mod_Exceptions.GetDefault
            Print_Document_Copy = mod_Exceptions.GetDefault
            Dim ReturnCode As Integer


            Select Case CopyNumber

                Case Driver_Common.enm_Fiskal_Document_Copy.Last

                    StatusBar_Show("Print_Document_Copy Last", 0, False)
                    Call mod_Debug.Console._Write("Print_Document_Copy Last", String.Empty, "Task_Begin", cls_Console.enm_MessageTypes.Information, cls_Console.enm_CategoryTypes.FiscalModule)

                    ' Repeats the last document; Bill_Compute calls this branch for each extra
                    ' bill copy.
                    ReturnCode = GalteDorFiscalUniversalDriver.PrintDuplicateReceipt

                    If ReturnCode <> 0 Then
                        EX.Result = False
                        EX.ErrNumber = ReturnCode
                        EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                        Return mod_Exceptions.Get(EX)
                    End If
                Case Driver_Common.enm_Fiskal_Document_Copy.At_Time_Interval

                    EX = Print_Document_Copy_At_Time_Interval(CopyNumber, Date_Time, thestartdate)
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    End If
                Case Driver_Common.enm_Fiskal_Document_Copy.AtTheZNumber

                    ' For a copy by Z number, the time mark from GetDateTime mode 2 replaces
                    ' Date_Time. The helper is then called with the
                    ' AtTheZNumber_Through_NonFiscal_System_Id11 kind instead of AtTheZNumber.
                    Dim AFplus_TimeMark As Date

                    ReturnCode = GalteDorFiscalUniversalDriver.GetDateTime(2, AFplus_TimeMark)
                    If ReturnCode <> 0 Then
                        EX.Result = False
                        EX.ErrNumber = ReturnCode
                        EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                        Return mod_Exceptions.Get(EX)
                    End If

                    EX = Print_Document_Copy_At_Time_Interval(Driver_Common.enm_Fiskal_Document_Copy.AtTheZNumber_Through_NonFiscal_System_Id11, AFplus_TimeMark, thestartdate)
                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    End If
                Case Driver_Common.enm_Fiskal_Document_Copy.AtTheZNumber_Through_NonFiscal_System_Id11

                    EX = Print_Document_Copy_At_Time_Interval(CopyNumber, Date_Time, thestartdate)

                    If EX.Result = False Then
                        Return mod_Exceptions.Get(EX)
                    End If

                ' AtTheNumberRange prints nothing, yet falls through to Result True.
                Case Driver_Common.enm_Fiskal_Document_Copy.AtTheNumberRange

                Case Else
                    Print_Document_Copy.Description = "COPY_TYPE_IS_NOT_SUPPORTED_BY_THIS_MODULE"
                    mod_Exceptions.Throw(Print_Document_Copy.Description, 0)
                    Exit Function
            End Select

            Print_Document_Copy.Result = True
        End Function
        ''' <summary>
        ''' Prints Lines as one non-fiscal document. Each non-empty piece becomes one PrintNormal
        ''' call, cut to Printer_Row_Lenght, between BeginNonFiscal and EndNonFiscal. Empty or
        ''' Nothing Lines print nothing and still return Result True.
        ''' </summary>
        Public Function Print_NoFiscalDocument(ByVal Lines As String) As mod_Exceptions.ExaException Implements IOBERONFiscalUniversalInterface.Print_NoFiscalDocument

            On Error Resume Next 'Do Not Delete

            Dim EX As mod_Exceptions.ExaException = mod_Exceptions.GetDefault
            Print_NoFiscalDocument = mod_Exceptions.GetDefault


            ' Without printer settings the method fails with number 1201 before any device call.
            If Fiscal_Printer Is Nothing Then
                Print_NoFiscalDocument.ErrNumber = 1201
                Print_NoFiscalDocument.Description = TranslateText("DEVICE_NOT_INSTALLED (in the configuration)")
                mod_Exceptions.Throw(TranslateText("DEVICE_NOT_INSTALLED (in the configuration)"), 1)

                Exit Function
            End If

            If Lines <> Nothing Then
                If Lines.Length <> 0 Then
                    Dim ReturnCode As Integer
                    Dim Lines_WithPaperFeed As String = Lines

                    '------- Prepare lines for printing -------
                    ' Add empty lines 
                    If Fiscal_Printer.PaperFeedLines > 0 Then
                        Dim ii As Integer
                        For ii = 1 To Fiscal_Printer.PaperFeedLines
                            Lines_WithPaperFeed = Lines_WithPaperFeed & vbNewLine
                        Next
                    End If
                    Dim PrintText() As String
                    PrintText = Lines.Split(vbNewLine)


                    ' Once the non-fiscal document is open, a failing line ends it before the
                    ' method returns the line's error.
                    ReturnCode = GalteDorFiscalUniversalDriver.BeginNonFiscal
                    If ReturnCode <> 0 Then
                        EX.Result = False
                        EX.ErrNumber = ReturnCode
                        EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                        Return mod_Exceptions.Get(EX)
                    End If

                    Dim Counter As Integer
                    For Counter = 0 To PrintText.Length - 1

                        If PrintText(Counter) <> Nothing Then

                            If PrintText(Counter).Length <> 0 Then
                                Dim S As String
                                S = PrintText(Counter)

                                ' Only pieces longer than 42 characters are cut. 42 characters are
                                ' taken, starting after a leading line feed if there is one.
                                ' Example: a 50-character piece that starts with a line feed keeps
                                ' characters 1 to 42.
                                If S.Length > Fiscal_Data.Fiscal_Const.Printer_Row_Lenght Then
                                    S = S.Substring(If(S(0) = vbLf, 1, 0), Fiscal_Data.Fiscal_Const.Printer_Row_Lenght)
                                End If
                                ' Remaining CR LF pairs and lone line feeds are removed, so the
                                ' device receives plain row text. A piece left empty is not
                                ' printed.
                                S = S.Replace(vbCrLf, "")
                                S = S.Replace(vbLf, "")
                                If S.Length <> 0 Then
                                    ReturnCode = GalteDorFiscalUniversalDriver.PrintNormal(S)
                                End If

                                ' When a piece is skipped, ReturnCode still holds the last
                                ' successful code, so this check passes and the loop goes on.
                                If ReturnCode <> 0 Then
                                    EX.Result = False
                                    EX.ErrNumber = ReturnCode
                                    EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                                    GalteDorFiscalUniversalDriver.EndNonFiscal(True)
                                    Return mod_Exceptions.Get(EX)
                                End If
                            End If
                        End If
                    Next

                    ReturnCode = GalteDorFiscalUniversalDriver.EndNonFiscal(True)
                    If ReturnCode <> 0 Then
                        EX.Result = False
                        EX.ErrNumber = ReturnCode
                        EX.Description = "Device error: " & CStr(ReturnCode) & " - " & GalteDorFiscalUniversalDriver.GetErrorString(ReturnCode)
                        Return mod_Exceptions.Get(EX)
                    End If

                    ' Stored only after EndNonFiscal succeeds, so a failed document leaves the
                    ' previous text in place.
                    Fiscal_Data.Journal_Last_PrintedText = Lines
                End If
            End If

            Print_NoFiscalDocument.Result = True
        End Function
        ''' <summary>
        ''' Status bar change event that the interface requires this driver to expose.
        ''' </summary>
        Public Event ev_StatusBar_Change As IOBERONFiscalUniversalInterface.ev_StatusBar_ChangeEventHandler Implements IOBERONFiscalUniversalInterface.ev_StatusBar_Change

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean).
            Dispose(True)
            ' Once Dispose has run, SuppressFinalize stops the garbage collector from also running
            ' a finalizer for this object.
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Module
