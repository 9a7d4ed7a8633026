Imports Exa.OBERON.ApplicationEnvironment.OBERON.OBERONInterfaceInfo
Imports Exa.OBERON.Devices.FiscalModule

Public Class IdentityTests

    <Fact>
    Public Sub Driver_Tells_The_Host_What_It_Is()
        ' The driver is never opened, so its identity does not depend on a connection.
        Dim Driver = New_Driver()
        Dim Info = CType(Driver, IOBERONInterface)

        Assert.Equal("UniversalInterface", Info.OBERONInterface_Name)
        ' The host's interface type is an integer, so the enum value is converted before
        ' comparing.
        Assert.Equal(CInt(enmOBERON_Interface_Type.FiscalModuleUniversalDriver), Info.OBERONInterface_Type)
        Assert.Equal(enm_FiskalModule_Model.AFplus_GalteDorUniversalInterface, Driver.Fiscal_Module_Model)
    End Sub

End Class
