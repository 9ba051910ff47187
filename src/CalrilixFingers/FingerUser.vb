Imports Calrilix.MFCore

Imports Calrilix.DataAccess.DbStructure

''' <summary>
''' Reads and writes a user's fingerprint rows through the data proxy; each query replaces
''' m_whereExpression and m_table, so their contents reflect only the latest call.
''' </summary>
Public Class FingerUser
    Private m_preferences As Preferences
    Private m_dataProxy As DataProxy
    Private m_whereExpression As WhereExpression
    Private m_table As Table

    ''' <summary>
    ''' Replaces the user's active fingers: every existing row for userId is disabled first, then
    ''' one row is inserted per list entry. An empty list therefore leaves the user with no enabled
    ''' fingers.
    ''' </summary>
    Public Sub setUserFingers(ByVal userId As Integer, ByVal userFingers As List(Of Finger))
        Dim userFinger As New Finger
        Dim fields, values As List(Of String)

        fields = New List(Of String)
        values = New List(Of String)

        ' Insert pairs fields and values by position, so this column order must match the order in
        ' which the loop adds values.
        fields.Add("USE_NID")
        fields.Add("FTY_NID")
        fields.Add("FIU_NUMBER")
        fields.Add("FIU_TEMPLATE")
        fields.Add("RAL_NID")

        ' Runs before the inserts so the rows written below are not disabled along with the old
        ' ones.
        Me.deactivatePreviousFingers(userId)

        For Each userFinger In userFingers
            ' One values list is refilled for every finger, so it is cleared before each row is
            ' built.
            values.Clear()
            values.Add(userId.ToString())

            values.Add(CInt(userFinger.GetFingerType()).ToString())
            values.Add(userFinger.GetFingerNumber().ToString())
            ' Only the template is quoted text: single quotes are doubled and the result is
            ' wrapped, so ab'c is sent as 'ab''c'; the other values go as bare numbers.
            values.Add("'" & userFinger.GetFingerTemplate().Replace("'", "''") & "'")
            values.Add(userFinger.GetAlgorithmType().ToString())

            m_dataProxy.Insert("TBL_FINGER_USER", fields, values)
        Next
    End Sub

    ''' <summary>
    ''' Sets FIU_ENABLED to 0 on all of the user's rows, whatever their algorithm; the rows stay in
    ''' the table.
    ''' </summary>
    Private Sub deactivatePreviousFingers(ByVal userId As Integer)
        Dim fields, values As New List(Of String)

        fields.Add("FIU_ENABLED")
        values.Add("0")

        m_whereExpression = New WhereExpression
        m_whereExpression.AddConnector(ExpressionConnector.OpenBracket)
        m_whereExpression.AddWhere(New SingularWhere("USE_NID", SingularConnector.Equal, userId.ToString(), False))
        m_whereExpression.AddConnector(ExpressionConnector.CloseBracket)
        m_dataProxy.Update("TBL_FINGER_USER", fields, values, m_whereExpression)
    End Sub

    ''' <summary>
    ''' Returns the user's enabled fingers, one Finger per row, or an empty list when none match. An
    ''' algorithmType of 0 or less skips the RAL_NID filter, so fingers of every algorithm come
    ''' back.
    ''' </summary>
    Public Function getUserFingers(ByVal userId As Integer, Optional ByVal algorithmType As Integer = 0) As List(Of Finger)
        Dim retVal As New List(Of Finger)
        Dim tables, fields As List(Of String)
        Dim row As Integer
        Dim column As Integer
        Dim currentFinger As Finger

        tables = New List(Of String)
        fields = New List(Of String)
        row = 0

        tables.Add("TBL_FINGER_USER")
        fields.Add("FTY_NID")
        fields.Add("FIU_NUMBER")
        fields.Add("FIU_TEMPLATE")
        fields.Add("RAL_NID")

        m_whereExpression = New WhereExpression

        m_whereExpression.AddConnector(ExpressionConnector.OpenBracket)

        m_whereExpression.AddWhere(New SingularWhere("USE_NID", SingularConnector.Equal, userId.ToString, False))

        m_whereExpression.AddConnector(ExpressionConnector.Conjunction)

        m_whereExpression.AddWhere(New SingularWhere("FIU_ENABLED", SingularConnector.Equal, "1", False))

        ' With algorithmType 2, the bracketed condition requires USE_NID equal to userId,
        ' FIU_ENABLED equal to 1 and RAL_NID equal to 2.
        If (algorithmType > 0) Then
            m_whereExpression.AddConnector(ExpressionConnector.Conjunction)

            m_whereExpression.AddWhere(New SingularWhere("RAL_NID", SingularConnector.Equal, algorithmType, False))
        End If

        m_whereExpression.AddConnector(ExpressionConnector.CloseBracket)

        m_table = m_dataProxy.SelectFrom(tables, fields, m_whereExpression, 0, 0, New List(Of String), True)

        If (m_table.GetRowCount() > 0) Then
            ' Column indexes follow the fields list above: 0 is type, 1 number, 2 template, 3
            ' algorithm.
            For row = 0 To m_table.GetRowCount() - 1
                currentFinger = New Finger

                column = 0

                currentFinger.SetFingerType(CType(m_table.GetElement(row, column), Finger.FingerTypes))

                column = 1
                currentFinger.SetFingerNumber(m_table.GetElement(row, column))

                column = 2
                currentFinger.SetFingerTemplate(m_table.GetElement(row, column))

                column = 3
                currentFinger.SetAlgorithmType(m_table.GetElement(row, column))

                retVal.Add(currentFinger)
            Next
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Returns how many enabled TBL_SECUREID_FINGER rows the user has, or 0 when there are none;
    ''' the SFP_NID values themselves are not read.
    ''' </summary>
    Public Function getUserFingersSecureID(ByVal userID As Integer) As Integer
        Dim retVal As Integer = 0
        Dim tables, fields As List(Of String)

        tables = New List(Of String)
        fields = New List(Of String)
        m_table = New Table

        tables.Add("TBL_SECUREID_FINGER")
        fields.Add("SFP_NID")


        m_whereExpression = New WhereExpression

        m_whereExpression.AddConnector(ExpressionConnector.OpenBracket)

        m_whereExpression.AddWhere(New SingularWhere("USE_NID", SingularConnector.Equal, userID.ToString, False))

        m_whereExpression.AddConnector(ExpressionConnector.Conjunction)

        m_whereExpression.AddWhere(New SingularWhere("SFP_ENABLED", SingularConnector.Equal, "1", False))

        m_whereExpression.AddConnector(ExpressionConnector.CloseBracket)

        m_table = m_dataProxy.SelectFrom(tables, fields, m_whereExpression, 0, 0, New List(Of String), True)

        If (m_table.GetRowCount > 0) Then
            retVal = m_table.GetRowCount
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' All queries above rely on m_dataProxy, which is set only here from DataProxy.GetInstance.
    ''' </summary>
    Public Sub New()
        m_preferences = Preferences.GetInstance
        m_dataProxy = DataProxy.GetInstance
        m_table = New Table
    End Sub

End Class
