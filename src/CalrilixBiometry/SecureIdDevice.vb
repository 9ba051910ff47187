' Implements a BiometryDevice that sends fingerprint images to a SecureID request queue and waits
' for the result, instead of matching locally. Enroll and Identify store the image under a fresh
' random number, create a request carrying that number, and poll it once per second, bounded by
' m_TimeOut. Enroll watches the request state and returns the result string as the template.
' Identify reads the result until it is a positive number. Update uses the random number left by
' the last Enroll or Identify to attach the user id to the stored finger rows and to queue a
' template update, so it must follow one of them.
Imports Calrilix.Fingers.Finger
Imports Calrilix.SecureID.Request
Imports Calrilix.DataAccess

Partial Public Class SecureIdDevice
    Inherits BiometryDevice

    ''' <summary>
    ''' Counts the seconds polled in the current wait; it is reset at the start of Enroll and
    ''' Identify.
    ''' </summary>
    Private m_Counter As Integer = 0
    Private m_CurrentRequestId As Integer = 0
    ''' <summary>
    ''' Last user id found by Identify; 0 means no match.
    ''' </summary>
    Private m_IdentifiedId As Integer = 0
    Private m_requestState As Request.State
    Private m_SecureIdRequest As Request = New Request
    ''' <summary>
    ''' Links the stored image, its request and the rows that Update changes; Update sets it back to
    ''' 0.
    ''' </summary>
    Private m_RandomNumber As Integer


    Public Sub New()
        MyBase.New()
    End Sub


    Public Overrides Sub Delete(ByVal userId As Integer)
    End Sub

    Public Overrides Function Enroll(ByRef theImage As Image, ByVal position As Integer, ByRef type As FingerTypes, Optional ByVal deviceId As Integer = 0, Optional ByVal userId As Integer = 0) As TemplateContainer
        Dim templateCont As New TemplateContainer
        Dim theRandom As Random = New Random

        ' Random.Next gives a non-negative Integer, which becomes the key of both the image and
        ' the request.
        m_RandomNumber = theRandom.Next()
        m_Counter = 0
        m_SecureIdRequest.AddFPImage(m_RandomNumber, gui.utils.ImageUtils.GetBytesFromImage(theImage, Nothing), position)
        ' The request carries the user id, the StationIP preference and the current session id,
        ' plus the random key that ties it to the image added above.
        m_CurrentRequestId = m_SecureIdRequest.CreateRequest(Request.Type.ENROLLMENT, Request.Priority.ENROLLMENT, userId, MFCore.Preferences.GetInstance().GetPreferenceValue("StationIP"), MFCore.ApplicationUser.GetInstance("", "", "", 0, 0, 1, "").GetSessionId(), m_RandomNumber)
        m_requestState = m_SecureIdRequest.GetRequestState(m_CurrentRequestId)
        ' Polls once a second until the request is CLOSED or CANCELED. Once m_Counter exceeds
        ' m_TimeOut, an enabled and set callback returning True resets the count for another
        ' period; any other case exits. With m_TimeOut 30, the 31st pass exits before sleeping,
        ' after about 30 seconds.
        While m_requestState <> Request.State.CLOSED And m_requestState <> Request.State.CANCELED
            m_Counter += 1
            If m_Counter > m_TimeOut Then
                If m_useCallback Then
                    If Not m_TheCallback Is Nothing Then
                        If m_TheCallback() Then
                            m_Counter = 0
                        Else
                            Exit While
                        End If
                    Else
                        Exit While
                    End If
                Else
                    Exit While
                End If
            End If
            System.Threading.Thread.Sleep(1000)
            m_requestState = m_SecureIdRequest.GetRequestState(m_CurrentRequestId)
        End While
        ' The state is read again because the loop may have ended by timeout rather than by a
        ' final state.
        m_requestState = m_SecureIdRequest.GetRequestState(m_CurrentRequestId)
        If m_requestState = Request.State.CLOSED Then
            templateCont.StringForm = m_SecureIdRequest.GetRequestResult(m_CurrentRequestId)
            templateCont.ErrorCode = ErrorCode.SUCCEED
        ElseIf m_requestState = Request.State.CANCELED Then
            templateCont.ErrorCode = ErrorCode.FAILED
        Else
            ' A request still open after the wait is marked CANCELED, and the caller gets
            ' DEVICE_ERROR.
            m_SecureIdRequest.RequestFinished(m_CurrentRequestId, Request.State.CANCELED, 0, 0)
            templateCont.ErrorCode = ErrorCode.DEVICE_ERROR
        End If
        Return templateCont
    End Function

    Public Overrides Function Identify(ByRef theImage As System.Drawing.Image) As Integer
        m_IdentifiedId = 0
        Dim theRandom As Random = New Random

        m_RandomNumber = theRandom.Next()
        m_Counter = 0
        m_SecureIdRequest.AddFPImage(m_RandomNumber, gui.utils.ImageUtils.GetBytesFromImage(theImage, Nothing), 0)
        ' Identification requests send user id 0 and session id 0.
        m_CurrentRequestId = m_SecureIdRequest.CreateRequest(Request.Type.IDENTIFICATION, Request.Priority.IDENTIFICATION, 0, MFCore.Preferences.GetInstance().GetPreferenceValue("StationIP"), 0, m_RandomNumber)
        ' A request id of 0 or less skips polling, so 0 is returned.
        If m_CurrentRequestId > 0 Then
            ' Checks the result at most m_TimeOut times, one second apart; only a numeric result
            ' above 0 ends the wait early. With m_TimeOut 10, an unanswered request returns 0
            ' after about 10 seconds.
            While m_Counter < m_TimeOut
                If IsNumeric(m_SecureIdRequest.GetRequestResult(m_CurrentRequestId)) Then
                    m_IdentifiedId = m_SecureIdRequest.GetRequestResult(m_CurrentRequestId)
                End If
                If m_IdentifiedId > 0 Then
                    Exit While
                End If
                System.Threading.Thread.Sleep(1000)
                m_Counter += 1
            End While
        End If
        Return m_IdentifiedId
    End Function

    Public Overrides Sub Update(ByVal userId As Integer, ByVal deviceId As Integer, ByVal groupId As Integer)
        Dim theFields, theValues As List(Of String)
        Dim theWheres As DbStructure.WhereExpression
        Dim theRequest As Request


        ' Builds an update that sets USE_NID to userId on TBL_SECUREID_FINGER rows whose
        ' SFP_RANDOM_ID equals the current random key, with the condition wrapped in parentheses.
        theFields = New List(Of String)
        theValues = New List(Of String)
        theWheres = New DbStructure.WhereExpression
        theFields.Add("USE_NID")
        theValues.Add(userId.ToString)

        'Parentesis de apertura
        theWheres.AddConnector(DbStructure.ExpressionConnector.P_OPEN)

        'Random Number
        theWheres.AddWhere(New DbStructure.SingularWhere("SFP_RANDOM_ID", DbStructure.SingularConnector.L_EQUAL, m_RandomNumber, False))

        'Parentesis de cierre
        theWheres.AddConnector(DbStructure.ExpressionConnector.P_CLOSE)


        m_dataProxy.Update("TBL_SECUREID_FINGER", theFields, theValues, theWheres)
        ' A separate Request object queues the UPDATE_TEMPLATE request with the same random key.
        theRequest = New Request
        theRequest.CreateRequest(Request.Type.UPDATE_TEMPLATE, Request.Priority.UPDATE_TEMPLATE, userId, MFCore.Preferences.GetInstance.GetPreferenceValue("StationIP"), MFCore.ApplicationUser.GetInstance("", "", "", 0, 0, 1, "").GetSessionId(), m_RandomNumber)
        ' After the key is cleared, a later Update without a new Enroll or Identify matches rows
        ' with SFP_RANDOM_ID 0.
        m_RandomNumber = 0
    End Sub

End Class
