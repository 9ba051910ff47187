' Wraps the reader functions declared in mo_declare behind a class whose methods return one of the
' RESPONSE_* strings instead of raw status codes. connect opens the serial port and sets
' isConnected. selectCard or selectCardInverted then requests, anticollides and selects a tag and
' sets isCardDetected, which the block and purse methods require. Those methods authenticate the
' block with the six-byte key parsed from m_PWD_RID before calling the library. start_automatic
' runs a background loop that calls selectCard every 200 ms and raises card_detected once each
' time a card appears, passing an RFID_Event with the detection flag and serial number.
Option Strict Off
Option Explicit On

Imports System.Runtime.CompilerServices
Imports System.Threading
''' <summary>
''' Immutable event data: both values are fixed by the constructor and exposed only through
''' read-only properties.
''' </summary>
Public Class RFID_Event
    Inherits EventArgs

    Private ReadOnly isCardNear As Boolean
    Private ReadOnly SN As String

    Public Sub New(ByVal card_detected As Boolean, ByVal serialnumber As String)
        SN = serialnumber
        isCardNear = card_detected
    End Sub

    Public ReadOnly Property card_Detected() As Boolean
        Get
            Return isCardNear
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String
        Get
            Return SN
        End Get
    End Property
End Class

''' <summary>
''' Signature of card_detected handlers; the automatic loop raises the event, so handlers run on the
''' polling thread, not the thread that called start_automatic.
''' </summary>
Public Delegate Sub RFID_EventHandler(ByVal sender As Object, ByVal e As RFID_Event)

''' <summary>
''' Drives one reader through the MasterRD.dll calls. Block and purse operations need
''' isCardDetected, which only a successful select sets. Selects, block and purse operations run
''' one at a time, so the automatic mode's polling cannot come between the steps of another.
''' </summary>
Public Class RFID_SL500
    Public Event card_detected As RFID_EventHandler

    ''' <summary>
    ''' Set only by a successful connect and cleared only by a successful disconnect; selectCard and
    ''' selectCardInverted refuse to run while it is False.
    ''' </summary>
    Private isConnected As Boolean = False
    Private m_port As Integer = 3
    Private m_baudrate As Long = 19200
    ''' <summary>
    ''' Declared without As, so under Option Strict Off both flags are Object holding Boolean
    ''' values; the loop in automaticMode runs while isAutoMode is True.
    ''' </summary>
    Private isAutoMode = False
    ''' <summary>
    ''' Set True only after request, anticollision and select all succeed, and set False only when
    ''' rf_request fails during a select; an anticollision or select failure leaves the previous
    ''' value in place.
    ''' </summary>
    Private isCardDetected = False

    ''' <summary>
    ''' Hex text of the authentication key: read_block, write_block and authenticate turn each of
    ''' the first six pairs of characters into one byte.
    ''' </summary>
    Private m_PWD_RID As String = "FFFFFFFFFFFF"
    ''' <summary>
    ''' Passed unchanged as the mode argument of every rf_M1_authentication2 call.
    ''' </summary>
    Private m_key As Byte = 96

    Public Property com_port() As Integer
        Get
            Return m_port
        End Get
        Set(ByVal Value As Integer)
            m_port = Value
        End Set
    End Property

    Public Property com_port_baudrate() As Long
        Get
            Return m_baudrate
        End Get
        Set(ByVal Value As Long)
            m_baudrate = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the settings; no port is opened until connect.
    ''' </summary>
    Public Sub New(ByVal com_port As Integer, ByVal baudrate As Long)
        m_port = com_port
        m_baudrate = baudrate
    End Sub

    ''' <summary>
    ''' Every public operation reports through one of these strings, so callers test results by
    ''' comparing against these fields rather than status codes.
    ''' </summary>
    Public ReadOnly RESPONSE_OK As String = "Operation Successful"
    Public ReadOnly RESPONSE_COM_ERR As String = "Opening Serial m_port Failure"
    Public ReadOnly RESPONSE_COM_CLOSE_ERR As String = "Closing Serial m_port Failure"
    Public ReadOnly RESPONSE_COM_ALREADY As String = "The operation was already done"
    Public ReadOnly RESPONSE_NO_TAG As String = "No Tag Detected"
    Public ReadOnly RESPONSE_AUTH_FAIL As String = "Authentication Fail"
    Public ReadOnly RESPONSE_READ_ERR As String = "Read Tag Fail"
    Public ReadOnly RESPONSE_WRITE_ERR As String = "Wrtie Tag Fail"
    Public ReadOnly RESPONSE_DATA_OVERFLOW As String = "Input Data is too long"
    Public ReadOnly RESPONSE_DEVICE_NOT_FOUND As String = "The Device couldn't be found"
    Public ReadOnly RESPONSE_COLL_ERR As String = "Collision Detected"

    ' ##############################################################################################
    '          SERIAL COMMUNICATION PORT SECTION
    ' ##############################################################################################

    Public Function connect() As String

        ' A second connect does not reopen the port.
        If isConnected Then
            Return RESPONSE_COM_ALREADY
        End If

        Dim retorno As Integer = 0

        ' CInt throws OverflowException if the stored baud rate is outside the Integer range; any
        ' nonzero status returns early and leaves isConnected False.
        retorno = rf_init_com(m_port, CInt(m_baudrate))
        If retorno <> 0 Then
            Return RESPONSE_COM_ERR
        End If
        changeLight(3)

        ' Marked connected before the beeps; two short beeps 200 ms apart signal success, and
        ' their status codes are ignored.
        isConnected = True
        rf_beep(0, 10)
        Thread.Sleep(200)
        rf_beep(0, 10)
        Return RESPONSE_OK
    End Function

    Public Function disconnect() As String

        Dim retorno As Integer = 0
        If Not isConnected Then
            Return RESPONSE_COM_ALREADY
        End If

        changeLight(1)
        retorno = rf_beep(0, 10)
        ' The beep status is overwritten unchecked, so only the close result decides the outcome;
        ' on failure isConnected stays True and disconnect can be tried again.
        retorno = rf_ClosePort()
        If retorno <> 0 Then
            Return RESPONSE_COM_ERR
        End If
        isConnected = False
        Return RESPONSE_OK

    End Function

    ' ##############################################################################################
    '          CRUD SECTION
    ' ##############################################################################################
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function read_block(ByVal block As Integer, ByRef response As String) As String

        ' Only the flag left by a previous select is checked; isConnected is not tested here.
        If Not isCardDetected Then
            Return RESPONSE_NO_TAG
        End If

        Dim keys(200) As Byte
        Dim dato(200) As Byte
        Dim num_Blocks As Byte
        Dim retorno As Integer = 0

        Dim auxString As String = Trim(m_PWD_RID)
        ' Example: the pair "A1" at characters 1-2 becomes &HA1, byte 161; keys(0) is later passed
        ' ByRef so the library receives the address of the key buffer.
        For retorno = 0 To 5
            keys(retorno) = CByte(Val("&H" & Mid(auxString, retorno * 2 + 1, 2)))
        Next retorno

        ' CByte throws OverflowException for block numbers outside 0 to 255, before any library
        ' call.
        Dim block_nro As Byte = CByte(block)

        ' Authentication must succeed for this block before rf_M1_read is attempted.
        retorno = rf_M1_authentication2(0, m_key, block_nro, keys(0))
        If retorno <> 0 Then
            Return RESPONSE_AUTH_FAIL
        End If

        ' The library fills dato from its first element and reports the byte count in num_Blocks,
        ' which bounds the formatting loop below.
        retorno = rf_M1_read(0, block_nro, dato(0), num_Blocks)
        If retorno <> 0 Then
            Return RESPONSE_READ_ERR
        End If

        auxString = ""
        ' Each byte becomes two upper-case hex digits: 10 gives Hex "A", padded to "00A", and
        ' Right keeps "0A"; a count of 0 yields an empty string, and response is assigned only on
        ' success.
        For retorno = 0 To num_Blocks - 1
            auxString &= Strings.Right("00" & Hex(dato(retorno)), 2)
        Next retorno
        response = auxString
        Return RESPONSE_OK
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function write_block(ByVal block As Integer, ByVal data As String) As String

        If Not isCardDetected Then
            Return RESPONSE_NO_TAG
        End If

        ' At most 32 characters, that is 16 bytes written as hex pairs; the length is checked
        ' before Trim, so surrounding spaces count toward it.
        If data.Length > 32 Then
            Return RESPONSE_DATA_OVERFLOW
        End If

        Dim retorno As Integer = 0
        Dim block_nro As Byte
        Dim keys(200) As Byte
        Dim dato(200) As Byte


        'Make hexstring into byte array
        Dim strtemp As String
        strtemp = Trim(m_PWD_RID)
        For retorno = 0 To 5
            keys(retorno) = CByte(Val("&H" & Mid(strtemp, retorno * 2 + 1, 2)))
        Next retorno

        'Writes 16 byte stream into dato(0) array
        strtemp = Trim(data)
        Console.WriteLine("---->" & strtemp)
        ' Pairs are read left to right from the trimmed text, so "0A1B..." gives dato(0) = 10 and
        ' dato(1) = 27; dato(0) is then handed ByRef as the start of the buffer.
        For retorno = 0 To 16
            dato(retorno) = CByte(Val("&H" & Mid(strtemp, retorno * 2 + 1, 2)))
        Next retorno

        'Set the parameters and call the function   
        block_nro = CByte(block)

        ' A failed authentication returns before anything is written to the tag.
        retorno = rf_M1_authentication2(0, m_key, block_nro, keys(0))
        If retorno <> 0 Then
            Return RESPONSE_AUTH_FAIL
        End If
        Console.WriteLine("--->" & CStr(block_nro))
        retorno = rf_M1_write(0, block_nro, dato(0))

        If retorno <> 0 Then
            Return RESPONSE_WRITE_ERR
        End If
        Return RESPONSE_OK
    End Function

    ' ##############################################################################################
    '          TAG HANDLE SECTION
    ' ##############################################################################################
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function selectCard(ByRef SN As String) As String

        If Not isConnected Then
            Return RESPONSE_DEVICE_NOT_FOUND
        End If

        Dim Snr(200) As Byte
        Dim Len_Snr As Byte
        Dim TagType As Short

        Dim output As Integer

        ' function : Search card & Anticollision 
        output = rf_request(0, Asc("R"), TagType)
        If output <> 0 Then
            isCardDetected = False
            Return RESPONSE_NO_TAG
        End If
        ' Asks for up to 4 serial bytes into Snr; Len_Snr receives the count actually returned.
        output = rf_anticoll(0, 4, Snr(0), Len_Snr)
        If output <> 0 Then
            Return RESPONSE_COLL_ERR
        End If
        Dim SNstring As String = ""
        ' Serial bytes in received order, two hex digits each: bytes 12 34 56 78 give "12345678".
        For output = 0 To Len_Snr - 1
            SNstring &= Strings.Right("00" & Hex(Snr(output)), 2)
        Next output
        ' function : Select Tag
        output = rf_select(0, Snr(0), 4, Len_Snr)
        If output <> 0 Then
            Return RESPONSE_NO_TAG
        End If
        ' Select Tag's process was ok
        changeLight(2)

        isCardDetected = True
        SN = SNstring
        Return RESPONSE_OK
    End Function

    ''' <summary>
    ''' Same sequence and state changes as selectCard; only the serial text differs, built from the
    ''' last received byte to the first.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function selectCardInverted(ByRef SN_Inverted As String) As String

        If Not isConnected Then
            Return RESPONSE_DEVICE_NOT_FOUND
        End If

        Dim Snr(200) As Byte
        Dim Len_Snr As Byte
        Dim TagType As Short

        Dim output As Integer

        ' function : Search card & Anticollision 
        output = rf_request(0, Asc("R"), TagType)
        If output <> 0 Then
            isCardDetected = False
            Return RESPONSE_NO_TAG
        End If
        output = rf_anticoll(0, 4, Snr(0), Len_Snr)
        If output <> 0 Then
            Return RESPONSE_COLL_ERR
        End If

        'Swap the bytes 
        'Creo que hay que cargar del lado derecho hacia el izquierdo ... copyear al revés
        Dim SNstring As String = ""
        For output = 0 To Len_Snr - 1
            ' The index Len_Snr - 1 - output walks backwards, so bytes 12 34 56 78 give
            ' "78563412".
            SNstring &= Strings.Right("00" & Hex(Snr(Len_Snr - 1 - output)), 2)
        Next output

        ' function : Select Tag
        output = rf_select(0, Snr(0), 4, Len_Snr)
        If output <> 0 Then
            Return RESPONSE_NO_TAG
        End If
        ' Select Tag's process was ok
        changeLight(2)

        isCardDetected = True
        SN_Inverted = SNstring
        Return RESPONSE_OK
    End Function

    ''' <summary>
    ''' Not synchronized and leaves isCardDetected unchanged until a later select runs rf_request;
    ''' the outcome is only written to the console.
    ''' </summary>
    Public Function halt()
        Dim retorno As Integer = rf_halt(0)
        If retorno <> 0 Then
            Console.WriteLine("Halt Fail!")
        Else
            Console.WriteLine("Halt Succeed")
            changeLight(3)
        End If
    End Function

    ''' <summary>
    ''' Runs on Auto_thread: every 200 ms it selects again, raises card_detected once when
    ''' isCardDetected becomes True, and resets already_notified only after a poll finds it False,
    ''' so a card kept on the reader is reported once.
    ''' </summary>
    Private Sub automaticMode()
        isAutoMode = True
        Dim already_notified As Boolean = False
        While isAutoMode
            Dim selected_SN As String
            Thread.Sleep(200)
            ' The returned status is ignored and only isCardDetected is consulted; selected_SN is
            ' filled only by a successful select.
            selectCard(selected_SN)
            If Not already_notified And isCardDetected Then
                onCardDetected(New RFID_Event(True, selected_SN))
                already_notified = True
            ElseIf Not isCardDetected And already_notified Then
                changeLight(3)
                already_notified = False
            End If
        End While
    End Sub

    Private Sub onCardDetected(ByVal e As RFID_Event)
        RaiseEvent card_detected(Me, e)
    End Sub

    ''' <summary>
    ''' Each call starts a new thread and replaces the reference held in Auto_thread.
    ''' </summary>
    Public Function start_automatic()
        Auto_thread = New Threading.Thread(AddressOf automaticMode)
        Auto_thread.Start()
    End Function

    ''' <summary>
    ''' Holds the polling thread between start_automatic and stop_automatic.
    ''' </summary>
    Dim Auto_thread As Threading.Thread

    ''' <summary>
    ''' Auto_thread must have been set by start_automatic; otherwise the Abort call throws
    ''' NullReferenceException.
    ''' </summary>
    Public Function stop_automatic()
        Auto_thread.Abort()
        Auto_thread = Nothing
    End Function

    Private Sub changeLight(ByVal color As Integer)
        Dim retorno As Integer = 0
    End Sub
    ' ##############################################################################################
    '          PURSE SECTION
    ' ##############################################################################################

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function incrementPurse(ByVal block As Integer, ByVal value As Integer) As String

        If Not isCardDetected Then
            Return RESPONSE_NO_TAG
        End If
        ' authenticate parses the key and authenticates this block; all four purse methods share
        ' it instead of repeating the parsing.
        If Not authenticate(block) Then
            Return RESPONSE_AUTH_FAIL
        End If

        Dim nro_block As Byte = CByte(block)
        Dim retorno As Integer = 0

        ' value goes to the library unchanged, with no range check here.
        retorno = rf_M1_increment(0, nro_block, value)
        If (retorno <> 0) Then
            Return RESPONSE_WRITE_ERR
        End If
        Return RESPONSE_OK
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function decrementPurse(ByVal block As Integer, ByVal value As Integer) As String

        If Not isCardDetected Then
            Return RESPONSE_NO_TAG
        End If
        If Not authenticate(block) Then
            Return RESPONSE_AUTH_FAIL
        End If

        Dim nro_block As Byte = CByte(block)
        Dim retorno As Integer = 0

        retorno = rf_M1_decrement(0, nro_block, value)
        If retorno <> 0 Then
            Console.WriteLine("Init Value Fail¡")
            Return RESPONSE_WRITE_ERR
        End If
        Return RESPONSE_OK
    End Function

    ''' <summary>
    ''' No As clause, so the result is typed Object, though it still holds one of the RESPONSE_*
    ''' strings.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function initPurse(ByVal block As Integer, ByVal value As Integer)

        If Not isCardDetected Then
            Return RESPONSE_NO_TAG
        End If
        If Not authenticate(block) Then
            Return RESPONSE_AUTH_FAIL
        End If

        Dim nro_block As Byte = CByte(block)
        Dim retorno As Integer = 0

        retorno = rf_M1_initval(0, nro_block, value)
        If retorno <> 0 Then
            Return RESPONSE_WRITE_ERR
        End If
        Return RESPONSE_OK
        
    End Function

    ''' <summary>
    ''' The balance reaches retorno only when rf_M1_readval succeeds; on any earlier return the
    ''' caller's variable keeps its value.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function balancePurse(ByVal block As Integer, ByRef retorno As Integer) As String

        If Not isCardDetected Then
            Return RESPONSE_NO_TAG
        End If

        If Not authenticate(block) Then
            Return RESPONSE_AUTH_FAIL
        End If

        Dim nro_block As Byte = CByte(block)
        Dim output As Integer = 0
        Dim Value As Integer

        output = rf_M1_readval(0, nro_block, Value)
        If (output <> 0) Then 'Balance Purse Fail!
            Return RESPONSE_READ_ERR
        End If
        Console.WriteLine("BALANCE" & CStr(Value))
        Console.WriteLine("Read Succeed!")
        retorno = Value
        Return RESPONSE_OK
    End Function

    ''' <summary>
    ''' Same key parsing and authentication as read_block, reduced to True only when the library
    ''' returns 0; its callers hold the instance lock while it runs.
    ''' </summary>
    Private Function authenticate(ByVal block As Integer) As Boolean

        Dim output As Integer
        Dim block_nro As Byte
        Dim keys(200) As Byte
        Dim dato(200) As Byte

        'Make hexstring into byte array
        Dim strtemp As String
        strtemp = Trim(m_PWD_RID)
        For output = 0 To 5
            keys(output) = CByte(Val("&H" & Mid(strtemp, output * 2 + 1, 2)))
        Next output

        block_nro = CByte(block)

        output = rf_M1_authentication2(0, m_key, block_nro, keys(0))
        If output <> 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sounds one short beep; the status is discarded.
    ''' </summary>
    Public Function beep()
        Dim retorno As Integer = rf_beep(0, 10)
    End Function
End Class
