Imports System.IO
Imports System.Threading
Imports RFID_SL500B
Imports Xunit

''' <summary>
''' Exercises RFID_SL500 against a device folder that BIOMETRIZE_DEVICES points at: the reader on
''' port 4 is backed by rfid/4/card.txt, whose serial, key and block lines describe the card in the
''' field. Each test connects, selects the card, then drives blocks, purse values or automatic
''' polling and checks the returned response codes; writing card.txt is what makes a card appear.
''' </summary>
Public Class RFID_SL500Tests
    Implements IDisposable

    ''' <summary>
    ''' A random folder name gives each test instance its own device tree, removed again in Dispose.
    ''' </summary>
    Private ReadOnly m_devices As String = Path.Combine(Path.GetTempPath(), "rfid" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_card As String = Path.Combine(m_devices, "rfid", "4", "card.txt")

    Public Sub New()
        ' Only the folder is created, so no card is present until a test writes card.txt.
        Directory.CreateDirectory(Path.GetDirectoryName(m_card))
        Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", m_devices)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_devices, True)
    End Sub

    Private Function Connected() As RFID_SL500
        Dim reader As New RFID_SL500(4, 19200)
        Assert.Equal(reader.RESPONSE_OK, reader.connect())
        Return reader
    End Function

    <Fact>
    Public Sub Connect_FindsOnlyThePortWithAReader()
        ' There is no rfid/9 folder, so connecting on port 9 reports a COM error.
        Dim missing As New RFID_SL500(9, 19200)
        Assert.Equal(missing.RESPONSE_COM_ERR, missing.connect())
        Dim reader As RFID_SL500 = Connected()
        ' Repeating connect or disconnect gives RESPONSE_COM_ALREADY rather than a new connection.
        Assert.Equal(reader.RESPONSE_COM_ALREADY, reader.connect())
        Assert.Equal(reader.RESPONSE_OK, reader.disconnect())
        Assert.Equal(reader.RESPONSE_COM_ALREADY, reader.disconnect())
    End Sub

    <Fact>
    Public Sub SelectCard_GivesTheSerialAndItsInverse_OrNoTag()
        Dim reader As RFID_SL500 = Connected()
        Dim serial As String = ""
        ' card.txt does not exist yet, so selection reports RESPONSE_NO_TAG.
        Assert.Equal(reader.RESPONSE_NO_TAG, reader.selectCard(serial))
        File.WriteAllText(m_card, "serial 0A1B2C3D" & vbLf)
        Assert.Equal(reader.RESPONSE_OK, reader.selectCard(serial))
        Assert.Equal("0A1B2C3D", serial)
        Assert.Equal(reader.RESPONSE_OK, reader.selectCardInverted(serial))
        ' The inverted form reverses the byte order: 0A 1B 2C 3D comes back as 3D 2C 1B 0A.
        Assert.Equal("3D2C1B0A", serial)
        reader.halt()
        reader.disconnect()
    End Sub

    <Fact>
    Public Sub Blocks_AreWrittenAndRead_WithTheSectorKey()
        File.WriteAllText(m_card, "serial 0A1B2C3D" & vbLf & "key 2 A0A1A2A3A4A5" & vbLf)
        Dim reader As RFID_SL500 = Connected()
        Dim data As String = ""
        ' The card file exists but no select has been done, so block reads still report no tag.
        Assert.Equal(reader.RESPONSE_NO_TAG, reader.read_block(4, data))
        reader.selectCard(data)
        Assert.Equal(reader.RESPONSE_OK, reader.write_block(5, "00112233445566778899AABBCCDDEEFF"))
        Assert.Equal(reader.RESPONSE_OK, reader.read_block(5, data))
        Assert.Equal("00112233445566778899AABBCCDDEEFF", data)
        ' Written blocks are kept in card.txt as "block <number> <hex>" lines.
        Assert.Contains("block 5 00112233445566778899AABBCCDDEEFF", File.ReadAllText(m_card))
        ' Sector 2 has another key than the reader's.
        Assert.Equal(reader.RESPONSE_AUTH_FAIL, reader.read_block(9, data))
        ' A block takes 32 hex digits; 33 characters are refused with RESPONSE_DATA_OVERFLOW.
        Assert.Equal(reader.RESPONSE_DATA_OVERFLOW, reader.write_block(5, New String("F"c, 33)))
        reader.disconnect()
    End Sub

    <Fact>
    Public Sub Purse_IsInitialisedIncrementedDecrementedAndRead()
        File.WriteAllText(m_card, "serial 0A1B2C3D" & vbLf)
        Dim reader As RFID_SL500 = Connected()
        Dim balance As Integer
        reader.selectCard("")
        ' Block 6 holds no purse value before initPurse, so balancing reports a read error.
        Assert.Equal(reader.RESPONSE_READ_ERR, reader.balancePurse(6, balance))
        Assert.Equal(reader.RESPONSE_OK, reader.initPurse(6, 100))
        Assert.Equal(reader.RESPONSE_OK, reader.incrementPurse(6, 50))
        Assert.Equal(reader.RESPONSE_OK, reader.decrementPurse(6, 30))
        Assert.Equal(reader.RESPONSE_OK, reader.balancePurse(6, balance))
        ' 100 from initPurse, plus 50, minus 30 gives 120.
        Assert.Equal(120, balance)
        reader.disconnect()
    End Sub

    <Fact>
    Public Sub AutomaticMode_RaisesCardDetectedWhenACardComes()
        Dim reader As RFID_SL500 = Connected()
        Dim detected As New ManualResetEvent(False)
        Dim seen As String = Nothing
        ' The handler may run off the test thread, so it signals the event that the wait below
        ' blocks on.
        AddHandler reader.card_detected, Sub(sender, e)
                                             seen = e.SerialNumber
                                             detected.Set()
                                         End Sub
        reader.start_automatic()
        ' Half a second of polling with no card must not raise the event.
        Thread.Sleep(500)
        Assert.Null(seen)
        File.WriteAllText(m_card, "serial 11223344" & vbLf)
        ' Writing a serial into card.txt brings a card into the field; polling must notice it
        ' within five seconds.
        Assert.True(detected.WaitOne(5000))
        ' Reads while the polling goes on are not broken by its selects.
        Dim data As String = ""
        Dim until As DateTime = DateTime.Now.AddSeconds(2)
        While DateTime.Now < until
            Assert.Equal(reader.RESPONSE_OK, reader.read_block(1, data))
        End While
        reader.stop_automatic()
        Assert.Equal("11223344", seen)
        reader.disconnect()
    End Sub
End Class
