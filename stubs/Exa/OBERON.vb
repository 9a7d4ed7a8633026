' Stand-in for the point-of-sale host program: the plug-in interfaces and the fiscal device types
' that it hands to a fiscal printer driver, holding only what the driver and its callers use.

Imports Exa.Basic.Exceptions
Imports Exa.OBERON.Devices
Imports Exa.OBERON.Devices.Device
Imports Exa.OBERON.Devices.Main

Namespace Exa.OBERON.ApplicationEnvironment.OBERON
    Public Class OBERONInterfaceInfo
        Public Enum enmOBERON_Interface_Type
            FiscalModuleUniversalDriver
        End Enum

        ''' <summary>What every plug-in of the host tells about itself.</summary>
        Public Interface IOBERONInterface
            ReadOnly Property OBERONInterface_Type As Integer
            ReadOnly Property OBERONInterface_Name As String
            ReadOnly Property OBERONInterface_Description As String
            ReadOnly Property OBERONInterface_VersionDate As Date
            ReadOnly Property OBERONInterface_Data As Object
        End Interface
    End Class
End Namespace

Namespace Exa.OBERON.Devices
    Public Module FiscalPrinter
        ''' <summary>The host's settings of the fiscal printer device.</summary>
        Public Class Driver_Common
            Public Enum enm_Fiscal_Balance
                X
                Z
                Z_Interval_Date
                Z_Interval_Days
                PeriodicReportByNumbers
                PeriodicReportByNumbers_ALL
            End Enum
            Public Enum enm_Fiskal_Document_Copy
                Last
                At_Time_Interval
                AtTheZNumber
                AtTheZNumber_Through_NonFiscal_System_Id11
                AtTheNumberRange
            End Enum
            Public Enum enum_CashDrawer_CanOpen_PIN
                Operator_PIN
                Operator_Administrator_PIN
            End Enum
            Public Delegate Sub dg_Status_Action(ByVal Text As String, ByVal Value As Integer, ByVal Visible As Boolean)

            Public Property CashDrawer_CanOpen_PIN As enum_CashDrawer_CanOpen_PIN
            Public Property PaperFeedLines As Integer

            Public Sub New(ByVal Owner As Object)
            End Sub
        End Class
    End Module
End Namespace

Namespace Exa.OBERON.Devices.Device
    ''' <summary>The port settings of a device.</summary>
    Public Class cls_Communication
        Public Enum enm_Port_Type
            Serial
            USB
        End Enum
        Public Property Port_Type As enm_Port_Type
        ''' <summary>The COM port number, or for USB the device number.</summary>
        Public Property Port_Number As Integer
        Public Property Port_Speed As Integer
    End Class
End Namespace

Namespace Exa.OBERON.Devices.Main
    Public Enum enm_Item_Compute_Flag
        Cash_Receipt
        No_Compute
        Cash_Writeoff
        IncreaseReceipt
    End Enum
End Namespace

Namespace Exa.OBERON.Devices.FiscalModule
    Public Enum enm_Fiscal_Data_Read
        All
        All_Text
        Fiscal_Data_Read_Flags
        Fiscal_Data_Read_PrintServiceInformation
        Print_Header_TextUserSection
        Print_Position_and_Fonts
        Print_TaxRates_Master
        Print_TaxRates_Master101_Alert
        Print_TaxRates_Slave_VATRates
        Print_TaxRates_Slave18to25_IsInControl
    End Enum

    Public Enum enm_Fiscal_Data_Write
        Cashier_Last_Used_Name
        Fiscal_Bill_Number_or_Period_Type
        Last_Bill_Print_Information_Last
        Print_Header_TextUserSection
        Print_TaxRates_Slave18to25_IsInControl
    End Enum

    Public Enum enm_FiskalModule_Model
        AFplus_GalteDorUniversalInterface
    End Enum

    ''' <summary>What the host knows of the fiscal device: its layout, VAT rates, texts and state.</summary>
    Public Class Fiscal_Data
        Public Enum enm_VAT_Rate_Flag
            None
            Enable_Sale_NoFiscal_NonChange
        End Enum

        Public Class Fiscal_Const_Values
            Public Property Display_Rows As Integer
            Public Property Display_Row_Lenght As Integer
            Public Property Item_Name_Lenght As Integer
            Public Property Printer_Row_Lenght As Integer
            Public Property DecimalPlace_PriceUnit As Integer
        End Class

        Public Class VAT_Rate_Values
            Public Property Rate As Double
            Public Property Flags As enm_VAT_Rate_Flag
        End Class

        Public Class Text_Header_Values
            Public Property Header_Additional_Complet As String
            ''' <summary>The user lines of the device's own header, a line each.</summary>
            Public Property Header_UserSection As String
        End Class

        Public Class Text_Footer_Values
            Public Property Footer_Complet As String
            Public Property Footer_Additional_Complet As String
        End Class

        Public Property Fiscal_Const As New Fiscal_Const_Values
        ''' <summary>Entry N is the device's VAT id N; entry 0 is unused.</summary>
        Public Property VAT_Rates As New List(Of VAT_Rate_Values)
        Public Property Text_Header As New Text_Header_Values
        Public Property Text_Footer As New Text_Footer_Values
        Public Property Journal_Last_PrintedText As String

        Public Property Firmware_Version As String
        Public Property Printer_Flag_Code As Integer
        Public Property Printer_State As Integer
        Public Property Printer_Mode As Integer
        Public Property Printer_Counter As Integer
        Public Property Printer_Limit As Integer
        Public Property Serial_Number As String
        Public Property Model As String
        Public Property Protocol_Version As String
        Public Property Fiscal_State As Boolean
        Public Property Device_Text As String
        Public Property Print_Position As String
        Public Property Print_Font As String
    End Class

    Friend Module Fiscal_Items
        Friend Function Item_Read(Of T)(ByVal Items As List(Of T), ByVal Index As Integer, ByRef Values As T) As mod_Exceptions.ExaException
            If Index < 0 OrElse Index >= Items.Count Then Return mod_Exceptions.Get("ITEM_INDEX_OUT_OF_RANGE: " & Index, 0)
            Values = Items(Index)
            Return New mod_Exceptions.ExaException With {.Result = True}
        End Function
    End Module

    ''' <summary>The bill that the host hands to the driver: its items and texts.</summary>
    Public Class Fiscal_Bill
        Public Class Fiscal_Bill_Item_Values
            Public Property Name As String = String.Empty
            Public Property Unit As String = String.Empty
            Public Property Notice As String = String.Empty
            Public Property Amount As Double
            ''' <summary>Discount in percent.</summary>
            Public Property Discount As Double
            Public Property VAT_Rate As Double
            Public Property ReturnablePackage As Boolean
            Public Property Item_Compute_Flag As enm_Item_Compute_Flag
            ''' <summary>The unit price with VAT as the host sets it, before the discount.</summary>
            Public Property Price_WithVAT_Unit_WithoutDiscount As Double

            Public ReadOnly Property Price_WithVAT_Unit As Double
                Get
                    Return Price_WithVAT_Unit_WithoutDiscount * (100 - Discount) / 100
                End Get
            End Property
            Public ReadOnly Property Price_WithVAT_WithoutDiscount As Double
                Get
                    Return Price_WithVAT_Unit_WithoutDiscount * Amount
                End Get
            End Property
            Public ReadOnly Property Price_WithVAT As Double
                Get
                    Return Price_WithVAT_Unit * Amount
                End Get
            End Property
        End Class

        Public Class Fiscal_Bill_PriceValues
            Public Property Price_Total As Double
        End Class

        Private ReadOnly Items As New List(Of Fiscal_Bill_Item_Values)
        Public Property Name As String = String.Empty
        Public Property Text_Before_Items As String = String.Empty
        Public Property Text_After_Items As String = String.Empty

        Public ReadOnly Property Item_Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property PriceValues As Fiscal_Bill_PriceValues
            Get
                Return New Fiscal_Bill_PriceValues With {.Price_Total = Items.Sum(Function(Item) Item.Price_WithVAT)}
            End Get
        End Property

        Public Sub Item_Add(ByVal Values As Fiscal_Bill_Item_Values)
            Items.Add(Values)
        End Sub

        Public Function Item_Read(ByVal Index As Integer, ByRef Values As Fiscal_Bill_Item_Values) As mod_Exceptions.ExaException
            Return Fiscal_Items.Item_Read(Items, Index, Values)
        End Function
    End Class

    ''' <summary>The payment lines of the bill.</summary>
    Public Class Fiscal_Bill_PaymentType
        Public Enum enumBill_Compute_Mode
            Normal
            RoundOnly_CurrencyPayment
        End Enum

        Public Class BillPaymentType_Values
            Public Property Name As String = String.Empty
            Public Property MeansOfPayment_Number As Integer
            Public Property Price As Double
            Public Property Price_Default_Currency As Double
            Public Property Currency As String = String.Empty
            Public Property Currency_Amout As Double
            Public Property Currency_ExchangeRate As Double
            Public Property Compute_Mode As enumBill_Compute_Mode
            Public Property Payment_Invoice As Boolean
            Public Property Print_Copies As Byte
        End Class

        Private ReadOnly Items As New List(Of BillPaymentType_Values)

        Public ReadOnly Property Item_Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Sub Item_Add(ByVal Values As BillPaymentType_Values)
            Items.Add(Values)
        End Sub

        Public Function Item_Read(ByVal Index As Integer, ByRef Values As BillPaymentType_Values) As mod_Exceptions.ExaException
            Return Fiscal_Items.Item_Read(Items, Index, Values)
        End Function
    End Class

    Public Module Driver_FiscalModule_UniversalInterface
        Public Enum enmFiscalFunctions
            FiscalInspection_Check
        End Enum

        ''' <summary>The host's settings that a driver reads.</summary>
        Public Class _OBERON_ApplicationSettings
            Public Property VAT_Type As Integer
            Public Property Currency_Code As String = String.Empty
            ''' <summary>The city where the business is.</summary>
            Public Property Company_City As String = String.Empty
        End Class

        ''' <summary>What the host calls on a fiscal printer driver.</summary>
        Public Interface IOBERONFiscalUniversalInterface
            Property _OBERON_ApplicationSettings As Driver_FiscalModule_UniversalInterface._OBERON_ApplicationSettings
            Property Bill As Fiscal_Bill
            ReadOnly Property Bill_Compute_IsNeeded_Verify As Boolean
            Property Bill_PaymentType As Fiscal_Bill_PaymentType
            ReadOnly Property Cash_In_IsSupport As Boolean
            ReadOnly Property Cash_Out_IsSupport As Boolean
            ReadOnly Property Cash_Payments_IsSupport As Boolean
            Property Communication As cls_Communication
            ReadOnly Property Communication_IsOpen As Boolean
            Property Fiscal_Data As Fiscal_Data
            ReadOnly Property Fiscal_Module_Model As enm_FiskalModule_Model
            ReadOnly Property Fiscal_Module_Name As String
            Property Fiscal_Printer As FiscalPrinter.Driver_Common
            Property Journal_Path_OBERON_Data_System_Fiscal As String
            ReadOnly Property Journal_ReadLastBill_IsSupport As Boolean
            Property Name_Device As String
            ReadOnly Property Print_NoFiscalDocument_IsSupport As Boolean
            Property Name_Cashier As String

            Function Balance(ByVal Type As Driver_Common.enm_Fiscal_Balance, Optional ByVal Date_Master As Date = Nothing, Optional ByVal Date_Slave As Date = Nothing, Optional ByVal BalanceDescription As String = "", Optional ByVal BalanceDescriptionAdditional As String = "") As mod_Exceptions.ExaException
            Function Bill_Compute() As mod_Exceptions.ExaException
            Function Cash_In(ByVal _Money As Byte, ByVal _Currency As String, ByVal Money_Value As Double, ByVal _Description As String) As mod_Exceptions.ExaException
            Function Cash_Out(ByVal _Money As Byte, ByVal _Currency As String, ByVal Money_Value As Double, ByVal _Description As String) As mod_Exceptions.ExaException
            Function CashDrawer_Open(ByVal Verify As Boolean) As mod_Exceptions.ExaException
            Function Communication_Close() As mod_Exceptions.ExaException
            Function Communication_Open() As mod_Exceptions.ExaException
            Function Display_ShowText(ByVal FirstRow As String, ByVal SecondRow As String) As mod_Exceptions.ExaException
            Function Fiscal_Data_Read(ByVal Fiscal_Data_Read_Type As enm_Fiscal_Data_Read, Optional ByVal Verify As Boolean = False) As mod_Exceptions.ExaException
            Function Fiscal_Data_Write(ByVal Fiscal_Data_Write_Type As enm_Fiscal_Data_Write) As mod_Exceptions.ExaException
            Function Fiscal_Data_Write_PaymentType(ByVal Fiscal_Bill_PaymentType As Fiscal_Bill_PaymentType) As mod_Exceptions.ExaException
            Function Fiscal_Functions_Special(ByVal Function_Type As Integer, ByRef Lines As String) As mod_Exceptions.ExaException
            Function Journal_Master_Open(Optional ByVal StatusBar_Action As Driver_Common.dg_Status_Action = Nothing) As mod_Exceptions.ExaException
            Function Journal_Master_Read(Optional ByVal StatusBar_Action As Driver_Common.dg_Status_Action = Nothing) As mod_Exceptions.ExaException
            Function Print_Document_Copy(ByVal CopyNumber As Driver_Common.enm_Fiskal_Document_Copy, Optional ByVal Date_Time As Date = Nothing, Optional ByVal thestartdate As Long = 0, Optional ByVal thestartnumber As Long = 0) As mod_Exceptions.ExaException
            Function Print_NoFiscalDocument(ByVal Lines As String) As mod_Exceptions.ExaException

            Event ev_StatusBar_Change(ByVal Text As String, ByVal Value As Integer, ByVal Visible As Boolean)
        End Interface
    End Module
End Namespace
