Imports Calrilix.DataAccess.DbStructure

Namespace ReaderRequest

    ''' <summary>
    ''' Requests to the terminal server, queued in TBL_READER_REQUEST. The server takes the pending
    ''' ones; an enrolment is PROCESSING with its template as result once the terminal has read the
    ''' finger, FINISHED when done, ERROR when it failed.
    ''' </summary>
    Public Class ReaderRequest
        ''' <summary>
        ''' Stored as RRQ_TYPE through CInt, so the table holds these numeric values, not the names.
        ''' </summary>
        Public Enum requestType
            UserEnrroll = 1
            ModifyUser = 2
            DeleteUser = 3
        End Enum

        Public Enum requestPriority
            PRIORITY_LOW = 0
            PRIORITY_MEDIUM = 1
            PRIORITY_HIGH = 2
        End Enum

        ''' <summary>
        ''' RRQ_STATE holds these codes. requestFinished moves every PENDING or PROCESSING request
        ''' of a reader to the state it is given.
        ''' </summary>
        Public Enum requestState
            PENDING = 0
            PROCESSING = 1
            FINISHED = 2
            [ERROR] = 3
        End Enum

        ''' <summary>
        ''' Taken when the object is made, so it keeps the database file configured at that moment
        ''' even if MFDatabase changes later.
        ''' </summary>
        Private ReadOnly m_dataProxy As DataProxy = DataProxy.GetInstance()

        Public Function createRequest(ByVal type As requestType, ByVal priority As requestPriority, ByVal userId As Integer, ByVal deviceId As Integer, ByVal sessionId As Integer, ByVal parameter As Integer) As Integer
            ' Values are typed objects, so the enums go in as integers. Every request starts
            ' PENDING, and the rowid that InsertGetId gives back is returned.
            Return m_dataProxy.InsertGetId("TBL_READER_REQUEST", New List(Of String) From {"RRQ_TYPE", "RRQ_PRIORITY", "USE_NID", "RDR_NID", "SES_NID", "RRQ_PARAMETER", "RRQ_STATE"},
                                           New List(Of Object) From {CInt(type), CInt(priority), userId, deviceId, sessionId, parameter, CInt(requestState.PENDING)})
        End Function

        Private Function Column(ByVal requestId As Integer, ByVal name As String) As Object
            ' Returns Nothing both for an unknown request and for a NULL in the column.
            Return m_dataProxy.SelectValue("TBL_READER_REQUEST", "RRQ_NID", requestId, name)
        End Function

        ''' <summary>The request's state, as its code and name; empty for an unknown request.</summary>
        Public Function getRequestState(ByVal requestId As Integer) As Dictionary(Of Integer, String)
            Dim states As New Dictionary(Of Integer, String)
            Dim state As Object = Column(requestId, "RRQ_STATE")
            ' A code outside the enum still gets an entry, named by its number: state 7 gives {7:
            ' "7"}, while state 1 gives {1: "PROCESSING"}.
            If state IsNot Nothing Then states(CInt(state)) = CType(CInt(state), requestState).ToString()
            Return states
        End Function

        Public Function getRequestResult(ByVal requestId As Integer) As String
            ' An unknown request or a NULL result reads as an empty string.
            Return If(Column(requestId, "RRQ_RESULT"), "").ToString()
        End Function

        ''' <summary>Ends the open requests of the reader with the state given.</summary>
        Public Sub requestFinished(ByVal deviceId As Integer, ByVal state As requestState)
            Dim where As New WhereExpression
            ' Builds "RDR_NID = @p1 AND (RRQ_STATE = @p2 OR RRQ_STATE = @p3)", with @p0 being the
            ' new state that Update sets. The brackets keep the OR from widening the match to
            ' other readers.
            where.AddWhere(New SingularWhere("RDR_NID", SingularConnector.Equal, deviceId, False))
            where.AddConnector(ExpressionConnector.Conjunction)
            where.AddConnector(ExpressionConnector.OpenBracket)
            where.AddWhere(New SingularWhere("RRQ_STATE", SingularConnector.Equal, CInt(requestState.PENDING), False))
            where.AddConnector(ExpressionConnector.Disjunction)
            where.AddWhere(New SingularWhere("RRQ_STATE", SingularConnector.Equal, CInt(requestState.PROCESSING), False))
            where.AddConnector(ExpressionConnector.CloseBracket)
            ' The state is sent as its number in text, and ToParameter turns it back into a Long.
            m_dataProxy.Update("TBL_READER_REQUEST", New List(Of String) From {"RRQ_STATE"}, New List(Of String) From {CInt(state).ToString()}, where)
        End Sub
    End Class

    ''' <summary>The terminals' state in TBL_READER (RDR_STATE 0: idle).</summary>
    Public Class ReaderState
        Public Sub SetReaderIdle(ByVal deviceId As Integer)
            Dim where As New WhereExpression
            where.AddWhere(New SingularWhere("RDR_NID", SingularConnector.Equal, deviceId, False))
            ' "0" is a caller literal read as the number 0, and only this reader's row is changed.
            DataProxy.GetInstance().Update("TBL_READER", New List(Of String) From {"RDR_STATE"}, New List(Of String) From {"0"}, where)
        End Sub
    End Class

End Namespace

Namespace SecureID.Request

    ''' <summary>
    ''' Requests to the SecureID server, queued in TBL_SECUREID_REQUEST, with the finger images they
    ''' need in TBL_SECUREID_FINGER under the request's random id. The server closes a request with
    ''' its result (an enrolment's template, an identification's user id) or cancels it.
    ''' </summary>
    Public Class Request
        ''' <summary>
        ''' These are the SRQ_STATE codes. GetRequestState also reports CANCELED for a request whose
        ''' row or state is missing.
        ''' </summary>
        Public Enum State
            OPEN = 0
            PROCESSING = 1
            CLOSED = 2
            CANCELED = 3
        End Enum

        Public Enum Type
            ENROLLMENT = 1
            IDENTIFICATION = 2
            UPDATE_TEMPLATE = 3
        End Enum

        ''' <summary>
        ''' Its values differ from Type's for the same names (ENROLLMENT is 1 as a type but 2 as a
        ''' priority), so a Priority must not be made by casting a Type.
        ''' </summary>
        Public Enum Priority
            UPDATE_TEMPLATE = 1
            ENROLLMENT = 2
            IDENTIFICATION = 3
        End Enum

        Private ReadOnly m_dataProxy As DataProxy = DataProxy.GetInstance()

        Public Sub AddFPImage(ByVal randomId As Integer, ByVal image As Byte(), ByVal position As Integer)
            ' The image is stored as a blob under the random id and the finger position, and the
            ' new row id is discarded.
            m_dataProxy.InsertGetId("TBL_SECUREID_FINGER", New List(Of String) From {"SFP_RANDOM_ID", "SFP_POSITION", "SFP_IMAGE"}, New List(Of Object) From {randomId, position, image})
        End Sub

        Public Function CreateRequest(ByVal requestType As Type, ByVal requestPriority As Priority, ByVal userId As Integer, ByVal station As String, ByVal sessionId As Integer, ByVal randomId As Integer) As Integer
            ' Stores randomId in the same SFP_RANDOM_ID column that AddFPImage fills. The request
            ' starts OPEN, and its rowid is returned.
            Return m_dataProxy.InsertGetId("TBL_SECUREID_REQUEST", New List(Of String) From {"SRQ_TYPE", "SRQ_PRIORITY", "USE_NID", "SRQ_STATION", "SES_NID", "SFP_RANDOM_ID", "SRQ_STATE"},
                                           New List(Of Object) From {CInt(requestType), CInt(requestPriority), userId, station, sessionId, randomId, CInt(State.OPEN)})
        End Function

        Private Function Column(ByVal requestId As Integer, ByVal name As String) As Object
            Return m_dataProxy.SelectValue("TBL_SECUREID_REQUEST", "SRQ_NID", requestId, name)
        End Function

        Public Function GetRequestState(ByVal requestId As Integer) As State
            Dim value As Object = Column(requestId, "SRQ_STATE")
            ' A missing row or a NULL state reads as CANCELED.
            Return If(value Is Nothing, State.CANCELED, CType(CInt(value), State))
        End Function

        Public Function GetRequestResult(ByVal requestId As Integer) As String
            Return If(Column(requestId, "SRQ_RESULT"), "").ToString()
        End Function

        Public Sub RequestFinished(ByVal requestId As Integer, ByVal finalState As State, ByVal userId As Integer, ByVal resultCode As Integer)
            Dim where As New WhereExpression
            where.AddWhere(New SingularWhere("SRQ_NID", SingularConnector.Equal, requestId, False))
            ' Changes only the SRQ_STATE of this request. Its code is sent as text and read back
            ' as a number by ToParameter.
            m_dataProxy.Update("TBL_SECUREID_REQUEST", New List(Of String) From {"SRQ_STATE"}, New List(Of String) From {CInt(finalState).ToString()}, where)
        End Sub
    End Class

End Namespace
