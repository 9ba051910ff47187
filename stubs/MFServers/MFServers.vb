' Stand-in for the MF terminal server and the SecureID server, which command other machines and are
' not here. It answers the requests queued in the MF database, twice a second:
' - terminal requests (TBL_READER_REQUEST): an enrolment waits for a finger on the terminal, the
'   image file in $BIOMETRIZE_DEVICES/terminal/<reader id>/, and then is PROCESSING with the
'   finger's template as result; a change or deletion of a user is FINISHED.
' - SecureID requests (TBL_SECUREID_REQUEST): an enrolment gives the template of its finger image
'   (CANCELED when there is none to read), an identification the id of the enrolled user whose
'   finger matches its image best (0 for none), an update of templates is CLOSED.
' Templates and matches come from the ZK engine stand-in. Run as "mono MFServers.exe" beside the
' program whose database it serves (same MFDatabase setting).
Imports System.IO
Imports System.Threading
Imports Calrilix.DataAccess.DbStructure
Imports Calrilix.ReaderRequest
Imports Calrilix.SecureID.Request

Public Module MFServers

    Public Sub Main()
        Console.WriteLine("MF servers stand-in answering " & Calrilix.MFCore.Preferences.GetInstance().GetPreferenceValue("MFDatabase"))
        Serve()
    End Sub

    ''' <summary>Answers the queued requests until the process ends.</summary>
    Public Sub Serve()
        While True
            ServeOnce()
            Thread.Sleep(500)
        End While
    End Sub

    Public Sub ServeOnce()
        ServeTerminals()
        ServeSecureId()
    End Sub

    Private Function Rows(ByVal table As String, ByVal columns As String(), ByVal field As String, ByVal value As Integer) As Table
        Dim where As New WhereExpression
        where.AddWhere(New SingularWhere(field, SingularConnector.Equal, value, False))
        Return DataProxy.GetInstance().SelectFrom(New List(Of String) From {table}, New List(Of String)(columns), where, 0, 0, New List(Of String) From {columns(0)}, True)
    End Function

    Private Sub SetColumns(ByVal table As String, ByVal keyField As String, ByVal key As Integer, ByVal fields As String(), ByVal values As String())
        Dim where As New WhereExpression
        where.AddWhere(New SingularWhere(keyField, SingularConnector.Equal, key, False))
        DataProxy.GetInstance().Update(table, New List(Of String)(fields), New List(Of String)(values), where)
    End Sub

    Private Function Quoted(ByVal text As String) As String
        Return "'" & text.Replace("'", "''") & "'"
    End Function

    ''' <summary>The ZK template of an image file, or Nothing when it holds no finger.</summary>
    Private Function TemplateOf(ByVal imageFile As String) As String
        Return ZKFPEngXControl.ZKFPEngX.TemplateOf(imageFile)
    End Function

    Private Function TemplateOf(ByVal image As Byte()) As String
        Dim file As String = Path.GetTempFileName()
        Try
            IO.File.WriteAllBytes(file, image)
            Return TemplateOf(file)
        Finally
            IO.File.Delete(file)
        End Try
    End Function

    Private Sub ServeTerminals()
        Dim pending As Table = Rows("TBL_READER_REQUEST", {"RRQ_NID", "RRQ_TYPE", "RDR_NID"}, "RRQ_STATE", ReaderRequest.requestState.PENDING)
        For row As Integer = 0 To pending.GetRowCount() - 1
            Dim id As Integer = CInt(pending.GetElement(row, 0))
            Dim reader As Integer = CInt(pending.GetElement(row, 2))
            If CInt(pending.GetElement(row, 1)) = ReaderRequest.requestType.UserEnrroll Then
                SetColumns("TBL_READER", "RDR_NID", reader, {"RDR_STATE"}, {"1"})
                Dim folder As String = Path.Combine(If(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES"), ""), "terminal", reader.ToString())
                Dim finger As String = If(Directory.Exists(folder), Directory.GetFiles(folder).OrderBy(Function(f) f, StringComparer.Ordinal).FirstOrDefault(), Nothing)
                Dim template As String = If(finger Is Nothing, Nothing, TemplateOf(finger))
                If template IsNot Nothing Then
                    SetColumns("TBL_READER_REQUEST", "RRQ_NID", id, {"RRQ_STATE", "RRQ_RESULT"}, {CInt(ReaderRequest.requestState.PROCESSING).ToString(), Quoted(template)})
                End If
            Else
                SetColumns("TBL_READER_REQUEST", "RRQ_NID", id, {"RRQ_STATE"}, {CInt(ReaderRequest.requestState.FINISHED).ToString()})
            End If
        Next
    End Sub

    Private Sub ServeSecureId()
        Dim open As Table = Rows("TBL_SECUREID_REQUEST", {"SRQ_NID", "SRQ_TYPE", "USE_NID", "SFP_RANDOM_ID"}, "SRQ_STATE", Request.State.OPEN)
        For row As Integer = 0 To open.GetRowCount() - 1
            Dim id As Integer = CInt(open.GetElement(row, 0))
            Dim user As Integer = CInt(open.GetElement(row, 2))
            Dim random As Integer = CInt(open.GetElement(row, 3))
            Dim fingers As Table = Rows("TBL_SECUREID_FINGER", {"SFP_NID", "SFP_IMAGE"}, "SFP_RANDOM_ID", random)
            Dim state As Request.State = Request.State.CLOSED
            Dim result As String = ""
            Select Case CInt(open.GetElement(row, 1))
                Case Request.Type.ENROLLMENT
                    For f As Integer = 0 To fingers.GetRowCount() - 1
                        Dim template As String = TemplateOf(CType(fingers.GetElement(f, 1), Byte()))
                        If template Is Nothing Then Continue For
                        SetColumns("TBL_SECUREID_FINGER", "SFP_NID", CInt(fingers.GetElement(f, 0)), {"SFP_TEMPLATE", "USE_NID"}, {Quoted(template), user.ToString()})
                        If result = "" Then result = template
                    Next
                    If result = "" Then state = Request.State.CANCELED
                Case Request.Type.IDENTIFICATION
                    result = "0"
                    If fingers.GetRowCount() > 0 Then
                        Dim probe As String = TemplateOf(CType(fingers.GetElement(0, 1), Byte()))
                        SetColumns("TBL_SECUREID_FINGER", "SFP_NID", CInt(fingers.GetElement(0, 0)), {"SFP_ENABLED"}, {"0"})
                        Dim enrolled As Table = Rows("TBL_SECUREID_FINGER", {"SFP_NID", "USE_NID", "SFP_TEMPLATE"}, "SFP_ENABLED", 1)
                        Dim best As Double = 0.25
                        For e As Integer = 0 To enrolled.GetRowCount() - 1
                            If probe Is Nothing OrElse enrolled.GetElement(e, 2) Is Nothing OrElse CInt(enrolled.GetElement(e, 1)) <= 0 Then Continue For
                            Dim distance As Double = ZKFPEngXControl.ZKFPEngX.Distance(probe, enrolled.GetElement(e, 2).ToString())
                            If distance < best Then
                                best = distance
                                result = enrolled.GetElement(e, 1).ToString()
                            End If
                        Next
                    End If
            End Select
            SetColumns("TBL_SECUREID_REQUEST", "SRQ_NID", id, {"SRQ_STATE", "SRQ_RESULT"}, {CInt(state).ToString(), Quoted(result)})
        Next
    End Sub

End Module
