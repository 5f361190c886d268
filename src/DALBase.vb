' Serves as the base for data-access classes that save a DataSet back to the database and collect
' error text along the way. UpdateData saves in three phases: deletions first, then additions,
' then modifications. Each phase hands the whole DataSet to an abstract method that a subclass
' supplies, then accepts or rejects only that phase's rows through EndChanges. Errors build up in
' one StringBuilder through SetErrorMsg, and callers read them with GetMessage, optionally
' clearing them. CreateDataRelation builds a cascading master-detail link for subclasses that
' assemble their DataSets.
Imports System
Imports System.Data
Imports System.Configuration
Imports System.Text

Public MustInherit Class DALBase
    Inherits MarshalByRefObject
    Implements SBPIDAL.IDAL

    Dim ProgrameVersion As String = "N"
    Private _ConnectionString As String = ConfigurationSettings.AppSettings("ConnectSQLString")
    Dim _MessageList As StringBuilder

    Public ReadOnly Property ConnectionString() As String
        Get
            ' While the class-level flag holds "N", the configured string is returned unchanged.
            ' Any other value rewrites the stored field to point at the local server, keeping the
            ' text from just before the database setting onward.
            If ProgrameVersion <> "N" Then
                _ConnectionString = "Server=(local);" & Mid(_ConnectionString, _ConnectionString.ToLower.IndexOf("database"))
            End If
            Return _ConnectionString
        End Get
    End Property

    Public MustOverride Function CreateDataSet() As DataSet Implements SBPIDAL.IDAL.CreateDataSet
    Protected MustOverride Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean
    Protected MustOverride Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
    Protected MustOverride Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean
    Protected MustOverride Function UpdateDataSet(ByRef inDS As System.Data.DataSet) As Boolean
    Public Sub New()
        MyBase.New()
        _MessageList = New StringBuilder(10)
    End Sub

    '--------------------------------------------------------------------------------
    ' 加入ERROR訊息到MessageList中
    '--------------------------------------------------------------------------------
    Protected Sub SetErrorMsg(ByVal messageText As String)
        ' Messages are appended with no separator, so several errors come back from GetMessage as
        ' one run of text.
        _MessageList.Append(messageText)
    End Sub

    Protected Sub SetErrorMsg(ByVal messageText As String, ByVal messageNo As Integer)
        Dim oErrMsg As ErrorCatch
        oErrMsg = New ErrorCatch
        ' The number picks a reworded message in ErrorCatch; numbers it does not know pass the
        ' text through unchanged.
        _MessageList.Append(oErrMsg.ShowErrorMsgBox(messageNo, messageText))
    End Sub

    '--------------------------------------------------------------------------------
    ' 取得訊息，並且將所有訊息一次回傳。
    '--------------------------------------------------------------------------------
    Public Function GetMessage(ByVal reset As Boolean) As String Implements SBPIDAL.IDAL.GetMessage
        Dim rsMessage As String
        rsMessage = _MessageList.ToString

        If reset Then
            ' Clearing happens after the text is copied out, so the returned string still holds
            ' every message gathered before the reset.
            _MessageList.Remove(0, _MessageList.Length)
        End If
        Return rsMessage
    End Function

    ''' <summary>
    ''' A phase runs only when the DataSet has rows in that state. A phase that returns False counts
    ''' an error and leaves its rows pending. A phase that throws a SystemException counts an error,
    ''' rejects its rows and records a message. Example: one deletion saves, then RunAddData returns
    ''' False for two added rows. The deletion is accepted, the two rows stay Added, iErrors is 1
    ''' and the result is False. With no pending changes, no phase runs and the result is True.
    ''' </summary>
    Public Function UpdateData(ByVal CurrDataSet As DataSet) As Boolean Implements SBPIDAL.IDAL.UpdateData
        Dim iErrors As Integer = 0
        If CurrDataSet.HasChanges(DataRowState.Deleted) Then
            Try
                If RunDeleteData(CurrDataSet) Then
                    ' Only the deleted rows are committed; added and modified rows stay for the
                    ' phases below.
                    EndChanges(CurrDataSet, DataViewRowState.Deleted, True)
                Else
                    iErrors += 1
                End If
            Catch ex As SystemException
                iErrors += 1
                ' Only the deletions are undone, so the later phases still save their rows.
                EndChanges(CurrDataSet, DataViewRowState.Deleted, False)
                Me.SetErrorMsg("刪除資料發生錯誤:" & ex.Message)
            End Try
        End If

        If CurrDataSet.HasChanges(DataRowState.Added) Then
            Try
                If RunAddData(CurrDataSet) Then
                    EndChanges(CurrDataSet, DataViewRowState.Added, True)
                Else    'False
                    iErrors += 1
                End If
            Catch ex As SystemException
                iErrors += 1
                EndChanges(CurrDataSet, DataViewRowState.Added, False)
                Me.SetErrorMsg("新增資料發生錯誤:" & ex.Message)
            End Try
        End If

        If CurrDataSet.HasChanges(DataRowState.Modified) Then
            Try
                If RunModifyData(CurrDataSet) Then
                    EndChanges(CurrDataSet, DataViewRowState.ModifiedCurrent, True)
                Else
                    iErrors += 1
                End If
            Catch ex As SystemException
                iErrors += 1
                EndChanges(CurrDataSet, DataViewRowState.ModifiedCurrent, False)
                Me.SetErrorMsg("修改資料發生錯誤:" & ex.Message)
            End Try
        End If

        If iErrors = 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Accepts, or else rejects, only the rows in the given state, in every table of the DataSet.
    ''' </summary>
    Private Sub EndChanges(ByVal CurrDataSet As DataSet, ByVal rowState As DataViewRowState, ByVal accept As Boolean)
        For Each tmpTable As DataTable In CurrDataSet.Tables
            ' Select returns an array copy, so accepting a deleted row or rejecting an added row,
            ' either of which removes it from the table, does not disturb the loop.
            For Each tmpRow As DataRow In tmpTable.Select("", "", rowState)
                If accept Then tmpRow.AcceptChanges() Else tmpRow.RejectChanges()
            Next
        Next
    End Sub

    Public Function CreateDataRelation(ByVal MasterTable As DataTable, ByVal DetailTable As DataTable, ByVal PKName As String, ByVal RelationName As String) As DataRelation

        Dim parentColumn As DataColumn
        Dim childColumn As DataColumn

        parentColumn = MasterTable.Columns(PKName)
        childColumn = DetailTable.Columns(PKName)

        Dim fkc As ForeignKeyConstraint = New ForeignKeyConstraint(RelationName, New DataColumn() {parentColumn}, New DataColumn() {childColumn})

        DetailTable.Constraints.Add(fkc)

        'Set action when PK is deleted/modified, and PK table is updated
        fkc.AcceptRejectRule = AcceptRejectRule.None
        ' Cascade deletes or rewrites detail rows when their master row is deleted or its key
        ' changes. AcceptRejectRule.None keeps AcceptChanges and RejectChanges on a master row
        ' from reaching its details.
        fkc.DeleteRule = Rule.Cascade
        fkc.UpdateRule = Rule.Cascade

        ' The relation is built with False so it adds no second constraint beside the one above.
        ' It is not attached to any DataSet; the caller must add it to Relations.
        Return New DataRelation(RelationName, New DataColumn() {parentColumn}, New DataColumn() {childColumn}, False)

    End Function

End Class
