' Binds the native reader functions in MasterRD.dll that RFID_SL500 calls, always passing device
' number 0 in icdev. Each function returns an Integer status, and the class treats only 0 as
' success. Parameters declared ByRef Byte receive the first element of a Byte array, so the
' library gets that array's address and reads or fills the bytes after it, with any lengths passed
' or returned through separate Byte parameters.
Option Strict Off
Option Explicit On


Module mo_declare
    ' ##############################################################################################
    '          SERIAL COMMUNICATION PORT SECTION
    ' ##############################################################################################
    Public Declare Function rf_init_com Lib "MasterRD.dll" (ByVal port As Integer, ByVal baud As Integer) As Integer
    Public Declare Function rf_ClosePort Lib "MasterRD.dll" () As Integer

    ' ##############################################################################################
    '          TAG HANDLE SECTION
    ' ##############################################################################################
    Public Declare Function rf_request Lib "MasterRD.dll" (ByVal icdev As Short, ByVal model As Byte, ByRef TagType As Short) As Integer
    ''' <summary>
    ''' bcnt is the number of serial bytes requested; pRLength returns how many were written into
    ''' the buffer starting at ppsnr.
    ''' </summary>
    Public Declare Function rf_anticoll Lib "MasterRD.dll" (ByVal icdev As Short, ByVal bcnt As Byte, ByRef ppsnr As Byte, ByRef pRLength As Byte) As Integer
    Public Declare Function rf_select Lib "MasterRD.dll" (ByVal icdev As Short, ByRef pSnr As Byte, ByVal srclen As Byte, ByRef size As Byte) As Integer
    ''' <summary>
    ''' key points at the first of the six key bytes, while model and block are passed by value.
    ''' </summary>
    Public Declare Function rf_M1_authentication2 Lib "MasterRD.dll" (ByVal icdev As Short, ByVal model As Byte, ByVal block As Byte, ByRef key As Byte) As Integer
    Public Declare Function rf_halt Lib "MasterRD.dll" (ByVal icdev As Short) As Integer

    ' ##############################################################################################
    '          CRUD SECTION
    ' ##############################################################################################
    Public Declare Function rf_M1_read Lib "MasterRD.dll" (ByVal icdev As Short, ByVal block As Byte, ByRef buff As Byte, ByRef pLen As Byte) As Integer
    ''' <summary>
    ''' No length is passed, so the library decides how many bytes it takes from the buffer starting
    ''' at buff.
    ''' </summary>
    Public Declare Function rf_M1_write Lib "MasterRD.dll" (ByVal icdev As Short, ByVal block As Byte, ByRef buff As Byte) As Integer

    ' ##############################################################################################
    '          PURSE SECTION
    ' ##############################################################################################
    Public Declare Function rf_M1_initval Lib "MasterRD.dll" (ByVal icdev As Short, ByVal block As Byte, ByVal value As Integer) As Integer
    Public Declare Function rf_M1_increment Lib "MasterRD.dll" (ByVal icdev As Short, ByVal block As Byte, ByVal value As Integer) As Integer
    Public Declare Function rf_M1_decrement Lib "MasterRD.dll" (ByVal icdev As Short, ByVal block As Byte, ByVal value As Integer) As Integer
    ''' <summary>
    ''' The stored value comes back through buff, unlike the other purse calls, which pass value
    ''' ByVal.
    ''' </summary>
    Public Declare Function rf_M1_readval Lib "MasterRD.dll" (ByVal icdev As Short, ByVal block As Byte, ByRef buff As Integer) As Integer
    Public Declare Function rf_light Lib "MasterRD.dll" (ByVal icdev As Short, ByVal color As Integer) As Integer
    ''' <summary>
    ''' time is passed through as given; every call in RFID_SL500 uses 10.
    ''' </summary>
    Public Declare Function rf_beep Lib "MasterRD.dll" (ByVal icdev As Short, ByVal time As Integer) As Integer

End Module
