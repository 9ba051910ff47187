' Collects hardware details from WMI into one text string when an instance is built, and returns
' that string afterwards. The constructor first fills a list of property names to ignore, then
' queries four WMI classes in turn. It walks every property of every returned object and appends
' each one that passes the filters. GetHardware does no querying of its own and only returns what
' the constructor built, so reading the hardware again needs a new instance. Entries are joined as
' "Name: value" with no separator between them.
Imports System
Imports System.Management
Imports System.IO
Imports System.Collections.Generic
Public Class HardwareInfo
#Region "Member Variables"
    ''' <summary>
    ''' WMI class names queried by the constructor; their order here is the order their properties
    ''' appear in the result.
    ''' </summary>
    Private m_listOfHardwareThings As List(Of String)
    ''' <summary>
    ''' Property names dropped by exact, case-sensitive match. A name like "MaxClockSpeed" is
    ''' skipped only because it is listed here, while unlisted names still go on to the substring
    ''' filters below.
    ''' </summary>
    Private m_listOfIgnoreThings As List(Of String)
    ''' <summary>
    ''' Reassigned for each class queried, so after construction it refers to the search for the
    ''' last class in the hardware list.
    ''' </summary>
    Private searcher As ManagementObjectSearcher
    ''' <summary>
    ''' Starts empty so the first append has nothing before it; if no property passes the filters it
    ''' stays empty and GetHardware returns an empty string.
    ''' </summary>
    Private m_hardwareInfo As String = ""
#End Region
#Region "CTOR"
    ''' <summary>
    ''' All WMI work happens here, so construction blocks until the four queries finish. Nothing
    ''' here catches exceptions from the queries, so a failing query escapes New and no instance is
    ''' created.
    ''' </summary>
    Public Sub New()
        ' The ignore list must be complete before the loop below, because each property is checked
        ' against it as it is read.
        m_listOfIgnoreThings = New List(Of String)
        'Adds a bunch of things that are not needed...a lot of useless junk
        m_listOfIgnoreThings.Add("AdapterType")
        m_listOfIgnoreThings.Add("Availability")
        m_listOfIgnoreThings.Add("BatteryRechargeTime")
        m_listOfIgnoreThings.Add("BatteryStatus")
        m_listOfIgnoreThings.Add("BootDevice")
        m_listOfIgnoreThings.Add("BuildType")
        m_listOfIgnoreThings.Add("L2CacheSpeed")
        m_listOfIgnoreThings.Add("CodeSet")
        m_listOfIgnoreThings.Add("ConfigManagerErrorCode")
        m_listOfIgnoreThings.Add("ConfigManagerUserConfig")
        m_listOfIgnoreThings.Add("CSCreationClassName")
        m_listOfIgnoreThings.Add("CSDVersion")
        m_listOfIgnoreThings.Add("CSName")
        m_listOfIgnoreThings.Add("CurrentClockSpeed")
        m_listOfIgnoreThings.Add("CurrentLanguage")
        m_listOfIgnoreThings.Add("CurrentTimeZone")
        m_listOfIgnoreThings.Add("DataExecutionPrevention_32BitApplications")
        m_listOfIgnoreThings.Add("DataExecutionPrevention_Available")
        m_listOfIgnoreThings.Add("DataExecutionPrevention_Drivers")
        m_listOfIgnoreThings.Add("DataExecutionPrevention_SupportPolicy")
        m_listOfIgnoreThings.Add("Debug")
        m_listOfIgnoreThings.Add("Description")
        m_listOfIgnoreThings.Add("EncryptionLevel")
        m_listOfIgnoreThings.Add("ErrorCleared")
        m_listOfIgnoreThings.Add("ErrorDescription")
        m_listOfIgnoreThings.Add("EstimatedChargeRemaining")
        m_listOfIgnoreThings.Add("EstimatedRunTime")
        m_listOfIgnoreThings.Add("ExpectedBatteryLife")
        m_listOfIgnoreThings.Add("ExpectedLife")
        m_listOfIgnoreThings.Add("ForegroundApplicationBoost")
        m_listOfIgnoreThings.Add("FreePhysicalMemory")
        m_listOfIgnoreThings.Add("FreeSpaceInPagingFiles")
        m_listOfIgnoreThings.Add("FreeVirtualMemory")
        m_listOfIgnoreThings.Add("FullChargeCapacity")
        m_listOfIgnoreThings.Add("GUID")
        m_listOfIgnoreThings.Add("InstallDate")
        m_listOfIgnoreThings.Add("Installed")
        m_listOfIgnoreThings.Add("InterfaceIndex")
        m_listOfIgnoreThings.Add("LargeSystemCache")
        m_listOfIgnoreThings.Add("LastBootUpTime")
        m_listOfIgnoreThings.Add("LastErrorCode")
        m_listOfIgnoreThings.Add("LocalDateTime")
        m_listOfIgnoreThings.Add("Locale")
        m_listOfIgnoreThings.Add("MaxClockSpeed")
        m_listOfIgnoreThings.Add("MaxNumberOfProcesses")
        m_listOfIgnoreThings.Add("MaxProcessMemorySize")
        m_listOfIgnoreThings.Add("MaxRechargeTime")
        m_listOfIgnoreThings.Add("MUILanguages")
        ' The same ignore list applies to all four classes, so every property called exactly Name
        ' is dropped from each of them.
        m_listOfIgnoreThings.Add("Name")
        m_listOfIgnoreThings.Add("NetConnectionID")
        m_listOfIgnoreThings.Add("NetConnectionStatus")
        m_listOfIgnoreThings.Add("NumberOfLicensedUsers")
        m_listOfIgnoreThings.Add("NumberOfProcesses")
        m_listOfIgnoreThings.Add("NumberOfUsers")
        m_listOfIgnoreThings.Add("OperatingSystemSKU")
        m_listOfIgnoreThings.Add("Organization")
        m_listOfIgnoreThings.Add("OSLanguage")
        m_listOfIgnoreThings.Add("OSProductSuite")
        m_listOfIgnoreThings.Add("OSType")
        m_listOfIgnoreThings.Add("OtherTypeDescription")
        m_listOfIgnoreThings.Add("PAEEnabled")
        m_listOfIgnoreThings.Add("PlusProductID")
        m_listOfIgnoreThings.Add("PlusVersionNumber")
        m_listOfIgnoreThings.Add("PNPDeviceID")
        m_listOfIgnoreThings.Add("PoweredOn")
        m_listOfIgnoreThings.Add("PowerManagementCapabilities")
        m_listOfIgnoreThings.Add("Primary")
        m_listOfIgnoreThings.Add("ProductType")
        m_listOfIgnoreThings.Add("RegisteredUser")
        m_listOfIgnoreThings.Add("ServicePackMajorVersion")
        m_listOfIgnoreThings.Add("ServicePackMinorVersion")
        m_listOfIgnoreThings.Add("SizeStoredInPagingFiles")
        m_listOfIgnoreThings.Add("SuiteMask")
        m_listOfIgnoreThings.Add("SoftwareElementID")
        m_listOfIgnoreThings.Add("SoftwareElementState")
        m_listOfIgnoreThings.Add("Status")
        m_listOfIgnoreThings.Add("StatusInfo")
        m_listOfIgnoreThings.Add("SystemCreationClassName")
        m_listOfIgnoreThings.Add("SystemName")
        m_listOfIgnoreThings.Add("Tag")
        m_listOfIgnoreThings.Add("TimeOfLastReset")
        m_listOfIgnoreThings.Add("TimeOnBattery")
        m_listOfIgnoreThings.Add("TimeToFullCharge")
        m_listOfIgnoreThings.Add("TotalSwapSpaceSize")
        m_listOfIgnoreThings.Add("TotalVirtualMemorySize")
        m_listOfIgnoreThings.Add("TotalVisibleMemorySize")

        m_listOfHardwareThings = New List(Of String)
        ' The order of these adds sets the order of the output text, since each class's properties
        ' are appended before the next class is queried.
        m_listOfHardwareThings.Add("Win32_BaseBoard")
        m_listOfHardwareThings.Add("Win32_BIOS")
        m_listOfHardwareThings.Add("Win32_MotherboardDevice")
        m_listOfHardwareThings.Add("Win32_Processor")

        ' Nesting runs class, then instance, then property; each class is queried and fully walked
        ' before the next one starts.
        For Each wmiCLass As String In m_listOfHardwareThings

            ' Builds the WQL query by concatenation, e.g. "select * from Win32_BIOS", which
            ' returns every property of every instance of that class.
            searcher = New ManagementObjectSearcher("select * from " + wmiCLass)

            ' A class with several instances appends each instance's properties one after another,
            ' with nothing marking where one instance ends and the next begins.
            For Each WMObj As ManagementObject In searcher.Get()
                For Each WMObjProperty As PropertyData In WMObj.Properties
                    ' Null-valued properties are skipped here, before the type checks below call
                    ' GetType on the value.
                    If WMObjProperty.Value IsNot Nothing Then
                        ' The exact-name ignore check comes first, so a listed name never reaches
                        ' the substring filters.
                        If (Not m_listOfIgnoreThings.Contains(WMObjProperty.Name)) Then
                            'Write out the value
                            If WMObjProperty.Value.GetType().ToString() = "System.String" Then
                                ' Only values whose run-time type is String or UInt32 are written;
                                ' any other type, such as Boolean, UInt16, UInt64 or an array,
                                ' falls through both branches and is dropped. Here a property is
                                ' rejected if its name or its string value contains any of the
                                ' eleven markers, matched case-sensitively. For example, a name
                                ' containing "Current" is dropped even though it is not on the
                                ' ignore list. Value is typed Object, so Value.Contains binds at
                                ' run time to String.Contains, which is valid because this branch
                                ' only runs for strings.
                                If (Not WMObjProperty.Name.Contains("Win32") And
                                    Not WMObjProperty.Value.Contains("Win32") And
                                    Not WMObjProperty.Name.Contains("Directory") And
                                    Not WMObjProperty.Value.Contains("Directory") And
                                    Not WMObjProperty.Name.Contains("BitsPerPixel") And
                                    Not WMObjProperty.Value.Contains("BitsPerPixel") And
                                    Not WMObjProperty.Name.Contains("Resolution") And
                                    Not WMObjProperty.Value.Contains("Resolution") And
                                    Not WMObjProperty.Name.Contains("Rate") And
                                    Not WMObjProperty.Value.Contains("Rate") And
                                    Not WMObjProperty.Name.Contains("Date") And
                                    Not WMObjProperty.Value.Contains("Date") And
                                    Not WMObjProperty.Name.Contains("Driver") And
                                    Not WMObjProperty.Value.Contains("Driver") And
                                    Not WMObjProperty.Name.Contains("Current") And
                                    Not WMObjProperty.Value.Contains("Current") And
                                    Not WMObjProperty.Name.Contains("InfSection") And
                                    Not WMObjProperty.Value.Contains("InfSection") And
                                    Not WMObjProperty.Name.Contains("InfFile") And
                                    Not WMObjProperty.Value.Contains("InfFile") And
                                    Not WMObjProperty.Name.Contains("VideoMode") And
                                    Not WMObjProperty.Value.Contains("VideoMode")) Then
                                    ' No separator is added, so properties "Manufacturer" = X
                                    ' followed by "Version" = Y produce "Manufacturer: XVersion:
                                    ' Y".
                                    m_hardwareInfo = m_hardwareInfo + WMObjProperty.Name + ": " + WMObjProperty.Value.ToString()
                                End If

                            End If


                            'write out the number
                            If WMObjProperty.Value.GetType().ToString() = "System.UInt32" Then
                                ' Uses the same marker list as the String branch, but the value
                                ' side is the decimal digits of a UInt32, which can never contain
                                ' these letters, so only the property name decides.
                                If (Not WMObjProperty.Name.Contains("Win32") And
                                    Not WMObjProperty.Value.ToString().Contains("Win32") And
                                    Not WMObjProperty.Name.Contains("Directory") And
                                    Not WMObjProperty.Value.ToString().Contains("Directory") And
                                    Not WMObjProperty.Name.Contains("BitsPerPixel") And
                                    Not WMObjProperty.Value.ToString().Contains("BitsPerPixel") And
                                    Not WMObjProperty.Name.Contains("Resolution") And
                                    Not WMObjProperty.Value.ToString().Contains("Resolution") And
                                    Not WMObjProperty.Name.Contains("Rate") And
                                    Not WMObjProperty.Value.ToString().Contains("Rate") And
                                    Not WMObjProperty.Name.Contains("Date") And
                                    Not WMObjProperty.Value.ToString().Contains("Date") And
                                    Not WMObjProperty.Name.Contains("Driver") And
                                    Not WMObjProperty.Value.ToString().Contains("Driver") And
                                    Not WMObjProperty.Name.Contains("Current") And
                                    Not WMObjProperty.Value.ToString().Contains("Current") And
                                    Not WMObjProperty.Name.Contains("InfSection") And
                                    Not WMObjProperty.Value.ToString().Contains("InfSection") And
                                    Not WMObjProperty.Name.Contains("InfFile") And
                                    Not WMObjProperty.Value.ToString().Contains("InfFile") And
                                    Not WMObjProperty.Name.Contains("VideoMode") And
                                    Not WMObjProperty.Value.ToString().Contains("VideoMode")) Then
                                    ' Example: a UInt32 property named NumberOfCores holding 4
                                    ' appends "NumberOfCores: 4" directly after the previous
                                    ' entry.
                                    m_hardwareInfo = m_hardwareInfo + WMObjProperty.Name + ": " + WMObjProperty.Value.ToString()
                                End If
                            End If

                        End If

                    End If
                Next
            Next
        Next

    End Sub
#End Region
#Region "Getter"

    ''' <summary>
    ''' Returns the text built once in the constructor; repeated calls return the same string and
    ''' never query WMI again.
    ''' </summary>
    Public Function GetHardware() As String
        m_hardwareInfo.Trim()
        Return m_hardwareInfo
    End Function
#End Region
End Class
