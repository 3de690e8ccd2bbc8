' Stand-in for the ISH.PM.Runtime.ClientInterface library (not served by any registry): PMClient starts and aborts
' process events in the event table T_PM_EVROOT (EventId, Bereich, SubBereich, EventSenderId, StatusNum).
Imports ISH.XMLStructure

Namespace ISH.PM.Runtime.ClientInterface

    Public NotInheritable Class PMClient

        ''' <summary>Events below this status are open; the program lists them the same way (StatusNum &lt; 40).</summary>
        Private Const FirstClosedStatus As Integer = 40
        ''' <summary>The status an aborted event gets.</summary>
        Private Const AbortedStatus As Integer = 90

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Aborts the open events of the same area, sub-area and sender and starts a new one with the given status
        ''' (and the event data when there is one). Answers the new EventId.
        ''' </summary>
        Public Shared Function CreateEventAbortExsisting(ds As ISHDataSource, bereich As String, subBereich As String, senderId As String, eventData As Object, statusNum As Integer) As Object
            ds.ExcecuteNonQuery("UPDATE T_PM_EVROOT SET StatusNum = @aborted WHERE Bereich = @bereich AND SubBereich = @sub AND EventSenderId = @sender AND StatusNum < @closed",
                ds.GetNewParameter("@aborted", AbortedStatus),
                ds.GetNewParameter("@bereich", bereich),
                ds.GetNewParameter("@sub", subBereich),
                ds.GetNewParameter("@sender", senderId),
                ds.GetNewParameter("@closed", FirstClosedStatus))
            Dim sql As String
            If eventData Is Nothing Then
                sql = "DECLARE @ids TABLE (ID sql_variant); INSERT INTO T_PM_EVROOT (Bereich, SubBereich, EventSenderId, StatusNum) OUTPUT inserted.EventId INTO @ids VALUES (@bereich, @sub, @sender, @status); SELECT ID FROM @ids"
            Else
                sql = "DECLARE @ids TABLE (ID sql_variant); INSERT INTO T_PM_EVROOT (Bereich, SubBereich, EventSenderId, StatusNum, EventData) OUTPUT inserted.EventId INTO @ids VALUES (@bereich, @sub, @sender, @status, @data); SELECT ID FROM @ids"
            End If
            Dim inserted As DataTable = ds.RunQuery(sql,
                ds.GetNewParameter("@bereich", bereich),
                ds.GetNewParameter("@sub", subBereich),
                ds.GetNewParameter("@sender", senderId),
                ds.GetNewParameter("@status", statusNum),
                ds.GetNewParameter("@data", If(eventData Is Nothing, Nothing, eventData.ToString())))
            Return If(inserted.Rows.Count > 0, inserted.Rows(0)(0), Nothing)
        End Function

        ''' <summary>Aborts the event when it is still open.</summary>
        Public Shared Sub AbortEvent(ds As ISHDataSource, eventId As Object)
            ds.ExcecuteNonQuery("UPDATE T_PM_EVROOT SET StatusNum = @aborted WHERE EventId = @id AND StatusNum < @closed",
                ds.GetNewParameter("@aborted", AbortedStatus),
                ds.GetNewParameter("@id", eventId),
                ds.GetNewParameter("@closed", FirstClosedStatus))
        End Sub
    End Class
End Namespace
