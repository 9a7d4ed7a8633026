Imports Exa.OBERON.Devices.FiscalModule.Driver_FiscalModule_UniversalInterface

''' <summary>
''' Creates the driver as the host does and reads what reached the device stand-in.
''' </summary>
Friend Module Host

    Private ReadOnly Log_Path As String = Path.Combine(Path.GetTempPath(), "GalteDorComm-tests.log")

    ''' <summary>
    ''' A new driver on port 3 at 9600 for cashier Ana, on a device whose reply table is the default
    ''' one with these lines before it; the device's log starts empty.
    ''' </summary>
    Friend Function New_Driver(ParamArray Table_Lines() As String) As IOBERONFiscalUniversalInterface
        Dim Table As String = Nothing
        If Table_Lines.Length > 0 Then
            Table = Path.Combine(Path.GetTempPath(), "GalteDorComm-tests.table")
            File.WriteAllLines(Table, Table_Lines.Concat(File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalteDorComm.table"))))
        End If
        Environment.SetEnvironmentVariable("GALTEDOR_DEVICE", Table)
        Environment.SetEnvironmentVariable("GALTEDOR_LOG", Log_Path)
        File.Delete(Log_Path)

        Dim Driver_Type = GetType(z_Communication).Assembly.GetTypes().First(Function(T) GetType(IOBERONFiscalUniversalInterface).IsAssignableFrom(T))
        Dim Driver = CType(Activator.CreateInstance(Driver_Type), IOBERONFiscalUniversalInterface)
        Driver.Communication.Port_Number = 3
        Driver.Communication.Port_Speed = 9600
        Driver.Name_Cashier = "Ana"
        Return Driver
    End Function

    ''' <summary>New_Driver, opened; the log then holds only what later jobs send.</summary>
    Friend Function Open_Driver(ParamArray Table_Lines() As String) As IOBERONFiscalUniversalInterface
        Dim Driver = New_Driver(Table_Lines)
        Assert.True(Driver.Communication_Open().Result)
        File.Delete(Log_Path)
        Return Driver
    End Function

    ''' <summary>z_Communication connected on port 3 to a device as New_Driver sets it up.</summary>
    Friend Function Open_Device(ParamArray Table_Lines() As String) As z_Communication
        New_Driver(Table_Lines)
        Dim Device As New z_Communication()
        Device.Initialize(True, 3, 9600)
        Assert.Equal(0, Device.Open())
        File.Delete(Log_Path)
        Return Device
    End Function

    ''' <summary>The calls that reached the device, name|params, without the reads of replies.</summary>
    Friend Function Device_Log() As String()
        If Not File.Exists(Log_Path) Then Return {}
        Return File.ReadAllLines(Log_Path).Where(Function(Line) Not Line.StartsWith("GetLastCommandResponse|")).ToArray()
    End Function

End Module
