' Runs the grid's incremental search and filtering, and manages saved views and row additions.
' _ThreadSearch reads the search box text and the user filter, turns the current sort string into
' a list with _SortStringToList, and takes the first sorted column as the column to search. On a
' bound DataView it rewrites RowFilter, always joined with the fixed _SqlFilter through _Filter.
' On unbound rows it sets each row's Visible flag and records hidden row indexes in
' vGridRowNotShow. Search text without an asterisk does not filter rows: it seeks a row, and the
' found position is handed through stPrivate.oAsyncSearch to _Execute_SearchFindRow. The view
' handlers list the .xml files of the view folder in a popup menu to save, load or delete a view,
' and _RowAdd adds rows through the bound DataView.
Imports System
Imports System.Data
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.IO.Ports


Imports WelsaLio_GP._ComponentModel
Imports WelsaLio_GP._Folder
Imports WelsaLio_GP._File
Imports WelsaLio_GP._String
Imports WelsaLio_GP._Int
Imports WelsaLio_GP._Resource

Imports ElreFen._Grid



Namespace _Grid
Partial Public Class DataGridView_List
    Inherits System.Windows.Forms.DataGridView
    Implements IDisposable

#Region "Object_Define"

#End Region

#Region "Thread"
    ''' <summary>
    ''' Funzione che esegue la ricerca
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub _ThreadSearch()
        Dim bVisible As Boolean
        Dim iPosition As Integer
        Dim iField As Integer
        Dim bFirstCharFilter As Boolean
        Dim bLastCharFilter As Boolean
        ' Set once a user filter text exists and the grid is active and enabled; from then on the
        ' user filter column decides row visibility in every branch.
        Dim bFilterUser As Boolean = False
        Dim bFirstCharUserFilter As Boolean = False
        Dim bLastCharUserFilter As Boolean = False
        ' Set when the grid must be redrawn at the end, either because a seek moved to a row or
        ' because the virtual row count was rebuilt.
        Dim bResfreshDGV As Boolean = False
        ' Holds the first sorted field; its Fieldname is left empty when there is no sort, which
        ' the bound filter branch reads as having no column to search in.
        Dim vGridSortField As New S_GridSortField
        Dim sFilterUser As String
        Dim sRowFilter As String
        ' Set whenever RowFilter is changed; in virtual mode it triggers the row-count rebuild
        ' after the main Try.
        Dim bRemoveSort As Boolean = False
        Dim bMemoryActivate As Boolean
        Dim oSeekInfo As S_SeekInfo = Nothing
        Dim oSeekInfoUserFilter As S_SeekInfo = Nothing
        ' Filled by _SortStringToList; only its first item is used.
        Dim oSortList As New List(Of S_GridSortField)

        Try
            Dim bFoundInSortList As Boolean

            'Elimina tutte le righe non visibile
            vGridRowNotShow.Clear()

            ' The user filter value starts as an empty string, so later lower-casing and asterisk
            ' tests on it never meet Nothing when no user filter is set.
            oSeekInfo.ValueToFind = stPrivate.oSearch.Text
            oSeekInfoUserFilter.ValueToFind = ""

            ' With no search text, no fixed filter and no user filter, the search reduces to
            ' showing every row.
            If String.IsNullOrEmpty(oSeekInfo.ValueToFind) AndAlso _
               String.IsNullOrEmpty(_SqlFilter) AndAlso String.IsNullOrEmpty(stPrivate.SqlFilterUser) Then
                If _DataSource Is Nothing Then
                    'Aggiornamento Solo Visualizzazione
                    For iPosition = 0 To Me.Rows.Count - 1
                        Me.Rows(iPosition).Visible = True
                    Next
                Else
                    Try
                        ' The fixed filter is empty in this branch, so clearing RowFilter leaves
                        ' the view unfiltered; bRemoveSort makes a virtual-mode grid rebuild its
                        ' rows below.
                        If Me._Activate AndAlso Me.Enabled Then
                            'Modifica della Visibilità delle Righe
                            If Not String.IsNullOrEmpty(_DataSource.RowFilter) Then
                                _DataSource.RowFilter = ""
                                bRemoveSort = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Else
                ' An asterisk anywhere makes the text a filter pattern; without one the text is a
                ' seek key that moves to a row instead of hiding rows.
                oSeekInfo.bFilter = (oSeekInfo.ValueToFind.IndexOf("*") >= 0)

                If Not String.IsNullOrEmpty(stPrivate.SqlFilterUser) Then
                    With oSeekInfoUserFilter
                        .ValueToFind = stPrivate.SqlFilterUser
                        ' A user filter without asterisks becomes a contains pattern, e.g. "rossi"
                        ' becomes "*rossi*"; a value that already has an asterisk is kept as
                        ' typed.
                        If .ValueToFind.IndexOf("*") < 0 Then _
                            .ValueToFind = "*" & .ValueToFind & "*"
                    End With
                End If

                'Cerca un eventuale sort avendolo fatto dal datasource
                Try
                    If _DataSource IsNot Nothing Then
                        ' A sort set on the DataView replaces the stored sort string, so the
                        ' search follows the column the view is sorted on; a failure here leaves
                        ' the stored sort as it was.
                        If Me._Activate AndAlso Me.Enabled Then _
                            stPrivate.oSort.Sort = _DataSource.Sort
                    End If
                Catch ex As Exception
                End Try

                If Me._Activate AndAlso Me.Enabled Then
                    'Trasformo l'ordinamento da stringa a lista ed in essa gestisco l'ordinamento per effettuare la ricerca
                    _SortStringToList(stPrivate.oSort.Sort, oSortList)

                    If Not String.IsNullOrEmpty(stPrivate.SqlFilterUser) Then
                        ' The return value is not used: bFilterUser is set even when the column
                        ' lookup fails.
                        _SeekInfoForColumn(stPrivate.FieldFilterUser, oSeekInfoUserFilter)
                        bFilterUser = True
                    End If

                    ' Nothing more happens unless there is a fixed filter, a user filter or a sort
                    ' column; without a sort the search text has no column to act on.
                    If (Not String.IsNullOrEmpty(_SqlFilter)) OrElse bFilterUser OrElse (oSortList.Count > 0) Then
                        bFoundInSortList = False

                        ', ********************************************************************************************
                        ', Cerco il primo campo ordinato
                        ', ********************************************************************************************
                        If oSortList.Count > 0 Then
                            ' Only the first sort field is searched; bFoundInSortList reports
                            ' whether _SeekInfoForColumn accepted it.
                            vGridSortField = oSortList.Item(0)
                            bFoundInSortList = _SeekInfoForColumn(vGridSortField.Fieldname, oSeekInfo)
                        Else
                            'Nascondo il nome della colonna
                            vGridSortField.Fieldname = ""
                        End If

                        ', ********************************************************************************************
                        ', Se Non trovo il Primo campo devo cercare un Filtro SQL o un Filtro Utente
                        ', ********************************************************************************************
                        If Not bFoundInSortList Then
                            ' Without a usable sort column the branch still runs when a fixed or
                            ' user filter is set, so those filters apply even though the search
                            ' text cannot.
                            If (Not String.IsNullOrEmpty(_SqlFilter)) OrElse bFilterUser Then bFoundInSortList = True
                        End If

                        If bFoundInSortList Then
                            Try
                                ' Seek branch: the search text has no asterisk, so rows are
                                ' filtered only by the user filter, and the text is then used to
                                ' move to a row.
                                If Not oSeekInfo.bFilter Then

                                    ', ********************************************************************************************
                                    ', Se sono qui devo Gestire la forma di predizione (Simile alle Ricerche 
                                    ', dei Motori di Ricerca Tipo Google)
                                    ', Se ho una forma Sql impostata lo posso fare più velocemente, tramite il DataSource
                                    ', ********************************************************************************************
                                    If _DataSource IsNot Nothing Then
                                        If Me._Activate AndAlso Me.Enabled Then
                                            ' Rebuilt on every pass from the user filter alone;
                                            ' the search text never goes into RowFilter in this
                                            ' branch.
                                            sRowFilter = ""
                                            If bFilterUser Then
                                                'Aggiornamento Solo Visualizzazione
                                                iField = oSeekInfoUserFilter.ValueToFind.IndexOf("*", 1)
                                                ' IndexOf("*", 1) skips a leading asterisk, so only
                                                ' an asterisk that is neither first nor last splits
                                                ' the value. For "*abc*" it returns 4, the last
                                                ' index, so the value falls through to a single LIKE
                                                ' term.
                                                If (iField > 0) AndAlso (iField < oSeekInfoUserFilter.ValueToFind.Length - 1) Then
                                                    With oSeekInfoUserFilter
                                                        ' Each piece becomes a LIKE term joined by "and":
                                                        ' the first anchored at the start, the last at the
                                                        ' end, the middle ones contained. Example: "ab*cd"
                                                        ' on field City gives "(City LIKE 'ab%' and City
                                                        ' LIKE '%cd')".
                                                        Dim vPart() As String = .ValueToFind.Split("*"c)

                                                        sRowFilter = "("
                                                        For iField = 0 To vPart.Length - 1
                                                            Select Case iField
                                                                Case 0
                                                                    sRowFilter &= String.Format("{0} LIKE {1}", stPrivate.FieldFilterUser, _CharEnclose(vPart(iField) & "%", "'"c))
                                                                Case vPart.Length - 1
                                                                    sRowFilter &= String.Format(" and {0} LIKE {1}", stPrivate.FieldFilterUser, _CharEnclose("%" & vPart(iField), "'"c))
                                                                Case Else
                                                                    sRowFilter &= String.Format(" and {0} LIKE {1}", stPrivate.FieldFilterUser, _CharEnclose("%" & vPart(iField) & "%", "'"c))
                                                            End Select
                                                        Next
                                                        sRowFilter &= ")"
                                                        vPart = Nothing
                                                    End With
                                                Else
                                                    ' A value with asterisks only at its ends goes to
                                                    ' LIKE as is, where the DataView expression syntax
                                                    ' reads an asterisk at either end as a wildcard.
                                                    sRowFilter = String.Format("{0} LIKE {1}", stPrivate.FieldFilterUser, _CharEnclose(oSeekInfoUserFilter.ValueToFind, "'"c))
                                                End If
                                                ' The outer parentheses keep the user filter grouped
                                                ' when _Filter appends " and (" plus the fixed
                                                ' filter.
                                                If Not String.IsNullOrEmpty(sRowFilter) Then _
                                                    sRowFilter = "(" & sRowFilter & ")"
                                            End If

                                            ' RowFilter is only reassigned when the combined text
                                            ' differs, so repeated searches with an unchanged user
                                            ' filter neither refilter the view nor rebuild virtual
                                            ' rows.
                                            If String.Compare(_DataSource.RowFilter, _Filter(sRowFilter)) <> 0 Then
                                                _DataSource.RowFilter = _Filter(sRowFilter)
                                                bRemoveSort = True
                                            End If
                                        End If
                                    Else
                                        ' Unbound rows: the outer asterisks are stripped and
                                        ' remembered as flags that pick the match mode below.
                                        bFirstCharUserFilter = oSeekInfoUserFilter.ValueToFind.StartsWith("*")
                                        bLastCharUserFilter = oSeekInfoUserFilter.ValueToFind.EndsWith("*")

                                        If bFirstCharUserFilter Then oSeekInfoUserFilter.ValueToFind = oSeekInfoUserFilter.ValueToFind.Remove(0, 1)
                                        If bLastCharUserFilter Then oSeekInfoUserFilter.ValueToFind = oSeekInfoUserFilter.ValueToFind.Remove(oSeekInfoUserFilter.ValueToFind.Length - 1, 1)

                                        'Rendo piccolo il termine per effettuare la ricerca
                                        oSeekInfoUserFilter.ValueToFind = oSeekInfoUserFilter.ValueToFind.ToLower

                                        ' Every row is visited; rows are shown or hidden in place
                                        ' and never removed.
                                        For iPosition = 0 To Me.Rows.Count - 1
                                            If bFilterUser Then
                                                ' The cell is read from the column held in
                                                ' oSeekInfoUserFilter.iColumn; an empty cell is
                                                ' treated as empty text rather than skipped.
                                                sFilterUser = Me.Rows(iPosition).Cells(oSeekInfoUserFilter.iColumn).Value
                                                If sFilterUser Is Nothing Then
                                                    sFilterUser = ""
                                                Else
                                                    sFilterUser = sFilterUser.ToLower
                                                End If

                                                bVisible = False

                                                ' Leading and trailing asterisks mean contains, a
                                                ' leading one only means ends-with, and anything
                                                ' else means starts-with. An inner one splits the
                                                ' value as the bound path does. Both sides are
                                                ' lower-cased before comparing.
                                                If oSeekInfoUserFilter.ValueToFind.IndexOf("*") >= 0 Then
                                                    ' Here the pattern still holds inner asterisks. For
                                                    ' example, "*ab*cd" is stripped to "ab*cd" with
                                                    ' bFirstCharUserFilter set, so _SeekMatch checks
                                                    ' that "ab" is contained and that "cd" ends the
                                                    ' text.
                                                    bVisible = _SeekMatch(sFilterUser, oSeekInfoUserFilter.ValueToFind, bFirstCharUserFilter, bLastCharUserFilter)
                                                ElseIf bFirstCharUserFilter AndAlso bLastCharUserFilter Then
                                                    'Aggiornamento Solo Visualizzazione
                                                    If sFilterUser.IndexOf(oSeekInfoUserFilter.ValueToFind) >= 0 Then bVisible = True
                                                Else
                                                    If bFirstCharUserFilter Then
                                                        'Aggiornamento Solo Visualizzazione
                                                        If sFilterUser.EndsWith(oSeekInfoUserFilter.ValueToFind) Then bVisible = True
                                                    Else
                                                        'Aggiornamento Solo Visualizzazione
                                                        If sFilterUser.StartsWith(oSeekInfoUserFilter.ValueToFind) Then bVisible = True
                                                    End If
                                                End If
                                            Else
                                                'Aggiornamento Solo Visualizzazione
                                                bVisible = True
                                            End If

                                            'Gestisco tutte le chiavi presenti nella riga non visibile
                                            If Not bVisible Then vGridRowNotShow.Add(iPosition)

                                            ' vGridRowNotShow was cleared at the start, so it ends
                                            ' up listing exactly the rows this pass hid.
                                            Me.Rows(iPosition).Visible = bVisible
                                        Next
                                    End If

                                    If Me._Activate AndAlso Me.Enabled Then
                                        ' _SeekMoveOnGrid receives the search text and the first
                                        ' sort field. Only when it reports a hit is the seek info
                                        ' stored in stPrivate.oAsyncSearch, from where
                                        ' _Execute_SearchFindRow reads the row and column to move
                                        ' to.
                                        If _SeekMoveOnGrid(oSeekInfo, vGridSortField) Then
                                            bResfreshDGV = True

                                            stPrivate.oAsyncSearch.oSeekInfo = oSeekInfo

                                            _Execute_SearchFindRow()
                                        End If
                                    End If
                                Else
                                    ' Filter branch on unbound rows: a row stays visible only if
                                    ' it passes the user filter and then the search pattern on the
                                    ' search column.
                                    If _DataSource Is Nothing Then
                                        bFirstCharFilter = oSeekInfo.ValueToFind.StartsWith("*")
                                        bLastCharFilter = oSeekInfo.ValueToFind.EndsWith("*")

                                        ' As with the user filter, outer asterisks are removed and
                                        ' kept as flags; e.g. "*ab*" becomes "ab" with both flags
                                        ' set, which is a contains test.
                                        If bFirstCharFilter Then oSeekInfo.ValueToFind = oSeekInfo.ValueToFind.Remove(0, 1)
                                        If bLastCharFilter Then oSeekInfo.ValueToFind = oSeekInfo.ValueToFind.Remove(oSeekInfo.ValueToFind.Length - 1, 1)

                                        '### Elimino i caratteri speciali nella stringa da cercare ###
                                        If bFilterUser Then
                                            bFirstCharUserFilter = oSeekInfoUserFilter.ValueToFind.StartsWith("*")
                                            bLastCharUserFilter = oSeekInfoUserFilter.ValueToFind.EndsWith("*")

                                            If bFirstCharUserFilter Then oSeekInfoUserFilter.ValueToFind = oSeekInfoUserFilter.ValueToFind.Remove(0, 1)
                                            If bLastCharUserFilter Then oSeekInfoUserFilter.ValueToFind = oSeekInfoUserFilter.ValueToFind.Remove(oSeekInfoUserFilter.ValueToFind.Length - 1, 1)
                                        End If

                                        'Rendo piccolo il termine per effettuare la ricerca
                                        oSeekInfoUserFilter.ValueToFind = oSeekInfoUserFilter.ValueToFind.ToLower
                                        ' Both patterns are lower-cased once here and each cell
                                        ' text per row, so matching ignores case.
                                        oSeekInfo.ValueToFind = oSeekInfo.ValueToFind.ToLower

                                        For iPosition = 0 To Me.Rows.Count - 1
                                            If bFilterUser Then
                                                sFilterUser = Me.Rows(iPosition).Cells(oSeekInfoUserFilter.iColumn).Value
                                                If sFilterUser Is Nothing Then
                                                    sFilterUser = ""
                                                Else
                                                    sFilterUser = sFilterUser.ToLower
                                                End If

                                                bVisible = False

                                                If oSeekInfoUserFilter.ValueToFind.IndexOf("*") >= 0 Then
                                                    bVisible = _SeekMatch(sFilterUser, oSeekInfoUserFilter.ValueToFind, bFirstCharUserFilter, bLastCharUserFilter)
                                                ElseIf bFirstCharUserFilter AndAlso bLastCharUserFilter Then
                                                    'Aggiornamento Solo Visualizzazione
                                                    If sFilterUser.IndexOf(oSeekInfoUserFilter.ValueToFind) >= 0 Then bVisible = True
                                                Else
                                                    If bFirstCharUserFilter Then
                                                        'Aggiornamento Solo Visualizzazione
                                                        If sFilterUser.EndsWith(oSeekInfoUserFilter.ValueToFind) Then bVisible = True
                                                    Else
                                                        'Aggiornamento Solo Visualizzazione
                                                        If sFilterUser.StartsWith(oSeekInfoUserFilter.ValueToFind) Then bVisible = True
                                                    End If
                                                End If
                                            Else
                                                'Aggiornamento Solo Visualizzazione
                                                bVisible = True
                                            End If

                                            ' The search column test runs only for rows that
                                            ' passed the user filter; its column is the one held
                                            ' in oSeekInfo.iColumn for the first sort field.
                                            If bVisible Then
                                                sFilterUser = Me.Rows(iPosition).Cells(oSeekInfo.iColumn).Value
                                                If sFilterUser Is Nothing Then
                                                    sFilterUser = ""
                                                Else
                                                    sFilterUser = sFilterUser.ToLower
                                                End If

                                                bVisible = False

                                                If oSeekInfo.ValueToFind.IndexOf("*") >= 0 Then
                                                    ' A pattern such as "*a*b*" arrives here as "a*b"
                                                    ' with both flags set, and _SeekMatch then only
                                                    ' requires "a" and "b" to be contained.
                                                    bVisible = _SeekMatch(sFilterUser, oSeekInfo.ValueToFind, bFirstCharFilter, bLastCharFilter)
                                                ElseIf bFirstCharFilter AndAlso bLastCharFilter Then
                                                    'Aggiornamento Solo Visualizzazione
                                                    If sFilterUser.IndexOf(oSeekInfo.ValueToFind.ToLower) >= 0 Then bVisible = True
                                                Else
                                                    If bFirstCharFilter Then
                                                        'Aggiornamento Solo Visualizzazione
                                                        If sFilterUser.EndsWith(oSeekInfo.ValueToFind.ToLower) Then bVisible = True
                                                    Else
                                                        'Aggiornamento Solo Visualizzazione
                                                        If sFilterUser.StartsWith(oSeekInfo.ValueToFind.ToLower) Then bVisible = True
                                                    End If
                                                End If
                                            End If

                                            'Gestisco tutte le chiavi presenti nella riga non visibile
                                            If Not bVisible Then vGridRowNotShow.Add(iPosition)

                                            ' Visible is set on both outcomes, so rows hidden by
                                            ' an earlier search reappear when they now match.
                                            Me.Rows(iPosition).Visible = bVisible
                                            sFilterUser = Nothing
                                        Next
                                    Else
                                        ' Filter branch on a bound DataView: the search pattern on
                                        ' the sorted field and the user filter become LIKE terms,
                                        ' are joined, and go with the fixed filter into RowFilter.
                                        If Me._Activate AndAlso Me.Enabled Then
                                            Try
                                                sFilterUser = ""
                                                ' With no sorted column the search text has no field
                                                ' to test, so only the user and fixed filters apply.
                                                If Not String.IsNullOrEmpty(oSeekInfo.ValueToFind) AndAlso Not String.IsNullOrEmpty(vGridSortField.Fieldname) Then
                                                    ' The search pattern enters the expression with its
                                                    ' asterisks, split by the same rule used for the
                                                    ' user filter above.
                                                    sFilterUser = oSeekInfo.ValueToFind

                                                    iField = oSeekInfo.ValueToFind.IndexOf("*", 1)
                                                    If (iField > 0) AndAlso (iField < oSeekInfo.ValueToFind.Length - 1) Then
                                                        With oSeekInfo
                                                            ' Example: "a*b" on sort field Name gives "(Name
                                                            ' LIKE 'a%' and Name LIKE '%b')". With a user filter
                                                            ' "*x*" on City and _SqlFilter "Id>0", the final
                                                            ' RowFilter is "(Name LIKE 'a%' and Name LIKE '%b')
                                                            ' and (City LIKE '*x*') and (Id>0)".
                                                            Dim vPart() As String = .ValueToFind.Split("*"c)

                                                            sFilterUser = "("
                                                            For iField = 0 To vPart.Length - 1
                                                                Select Case iField
                                                                    Case 0
                                                                        sFilterUser &= String.Format("{0} LIKE {1}", vGridSortField.Fieldname, _CharEnclose(vPart(iField) & "%", "'"c))
                                                                    Case vPart.Length - 1
                                                                        sFilterUser &= String.Format(" and {0} LIKE {1}", vGridSortField.Fieldname, _CharEnclose("%" & vPart(iField), "'"c))
                                                                    Case Else
                                                                        sFilterUser &= String.Format(" and {0} LIKE {1}", vGridSortField.Fieldname, _CharEnclose("%" & vPart(iField) & "%", "'"c))
                                                                End Select
                                                            Next
                                                            sFilterUser &= ")"
                                                            vPart = Nothing
                                                        End With
                                                    Else
                                                        sFilterUser = String.Format("{0} LIKE {1}", vGridSortField.Fieldname, _CharEnclose(oSeekInfo.ValueToFind, "'"c))
                                                    End If
                                                End If

                                                sRowFilter = ""
                                                If bFilterUser Then
                                                    'Aggiornamento Solo Visualizzazione
                                                    iField = oSeekInfoUserFilter.ValueToFind.IndexOf("*", 1)
                                                    If (iField > 0) AndAlso (iField < oSeekInfoUserFilter.ValueToFind.Length - 1) Then
                                                        With oSeekInfoUserFilter
                                                            Dim vPart() As String = .ValueToFind.Split("*"c)

                                                            sRowFilter = "("
                                                            For iField = 0 To vPart.Length - 1
                                                                Select Case iField
                                                                    Case 0
                                                                        sRowFilter &= String.Format("{0} LIKE {1}", stPrivate.FieldFilterUser, _CharEnclose(vPart(iField) & "%", "'"c))
                                                                    Case vPart.Length - 1
                                                                        sRowFilter &= String.Format(" and {0} LIKE {1}", stPrivate.FieldFilterUser, _CharEnclose("%" & vPart(iField), "'"c))
                                                                    Case Else
                                                                        sRowFilter &= String.Format(" and {0} LIKE {1}", stPrivate.FieldFilterUser, _CharEnclose("%" & vPart(iField) & "%", "'"c))
                                                                End Select
                                                            Next
                                                            sRowFilter &= ")"
                                                            vPart = Nothing
                                                        End With
                                                    Else
                                                        sRowFilter = String.Format("{0} LIKE {1}", stPrivate.FieldFilterUser, _CharEnclose(oSeekInfoUserFilter.ValueToFind, "'"c))
                                                    End If
                                                    If Not String.IsNullOrEmpty(sRowFilter) Then _
                                                        sRowFilter = "(" & sRowFilter & ")"
                                                End If

                                                ' " and " is inserted only when both parts are
                                                ' non-empty, so either part alone forms a valid
                                                ' expression.
                                                If Not String.IsNullOrEmpty(sFilterUser) AndAlso Not String.IsNullOrEmpty(sRowFilter) Then sFilterUser &= " and "
                                                sFilterUser &= sRowFilter

                                                ' Unlike the seek branch, RowFilter is assigned on
                                                ' every pass, so bRemoveSort is always set here.
                                                _DataSource.RowFilter = _Filter(sFilterUser)
                                                bRemoveSort = True
                                            Catch ex As Exception
                                                ' If the view rejects the expression, or any step
                                                ' above throws, the view falls back to the fixed
                                                ' filter alone rather than keeping the previous
                                                ' search.
                                                Try
                                                    If String.Compare(_DataSource.RowFilter, _Filter("")) <> 0 Then
                                                        _DataSource.RowFilter = _Filter("")
                                                        bRemoveSort = True
                                                    End If
                                                Catch ex2 As Exception
                                                End Try
                                            End Try
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' Resetting RowCount to 0 and then to the view's Count makes the virtual-mode grid
            ' fetch its rows again under the new filter. _Activate is held false during the reset
            ' and then restored to its prior value.
            If bRemoveSort AndAlso Me.VirtualMode Then
                bMemoryActivate = Me._Activate
                Me._Activate = False
                Try
                    Me.RowCount = 0
                    Me.RowCount = _DataSource.Count
                Catch ex As Exception
                End Try

                Me._Activate = bMemoryActivate

                bResfreshDGV = True
            End If

            ' A row hidden above may be the current one, which Mono keeps current: the current
            ' cell goes to the first visible row.
            If Me.CurrentRow IsNot Nothing AndAlso Not Me.CurrentRow.Visible Then
                ' GetFirstRow returns -1 when no row is visible, and the current cell is then
                ' cleared; otherwise the column of the current cell is kept.
                iPosition = Me.Rows.GetFirstRow(DataGridViewElementStates.Visible)
                Me.CurrentCell = If(iPosition < 0, Nothing, Me.Rows(iPosition).Cells(Me.CurrentCell.ColumnIndex))
            End If

            If bResfreshDGV Then Me.Refresh()

            ' Runs after every search, including when nothing changed.
            _ShowRecordNumber(True)
        Catch ex As Exception
        End Try

        Try
            ' Each step above swallows its own exceptions, so the event is raised after every
            ' call.
            RaiseEvent _evSearchExecuted(Me)
        Catch ex As Exception
        End Try

        sFilterUser = Nothing
        oSortList.Clear()
        oSortList = Nothing
    End Sub

    ''' <summary>
    ''' Matches a lower-cased cell text against a search value that still holds inner asterisks,
    ''' its outer ones already stripped (bFirstChar, bLastChar). As the LIKE terms of the bound
    ''' path, the first piece is a prefix, the last a suffix and each other piece is contained.
    ''' Example: "ab*cd" matches "abxcd" but not "xabcd".
    ''' </summary>
    Private Function _SeekMatch(ByVal sText As String, ByVal sValueToFind As String, ByVal bFirstChar As Boolean, ByVal bLastChar As Boolean) As Boolean
        ' Splitting on "*" gives one more piece than there are asterisks; consecutive asterisks
        ' give empty pieces, and an empty piece passes every test below.
        Dim vPart() As String = sValueToFind.Split("*"c)
        Dim iPart As Integer

        For iPart = 0 To vPart.Length - 1
            ' The first piece is anchored at the start only when no leading asterisk was stripped;
            ' with bFirstChar set it falls to the contains test.
            If iPart = 0 AndAlso Not bFirstChar Then
                If Not sText.StartsWith(vPart(iPart)) Then Return False
            ElseIf iPart = vPart.Length - 1 AndAlso Not bLastChar Then
                ' Likewise, the last piece is anchored at the end only when no trailing asterisk
                ' was stripped.
                If Not sText.EndsWith(vPart(iPart)) Then Return False
            ElseIf sText.IndexOf(vPart(iPart)) < 0 Then
                ' Pieces are tested independently, not in sequence: with both flags set, "ab*cd"
                ' also matches "cdab".
                Return False
            End If
        Next
        ' Reached only when no piece failed.
        Return True
    End Function

    ''' <summary>
    ''' Ensures tmrMain is enabled on the UI thread. From another thread it calls itself again
    ''' through Invoke with the same argument; on the UI thread it turns the timer on if it is off.
    ''' Obj is only passed along.
    ''' </summary>
    Private Sub _Execute_DelegateTmrMain(ByVal Obj As Object)
        If Me.InvokeRequired Then
            Try
                Dim oDelegate As New Delegate_TmrMain(AddressOf _Execute_DelegateTmrMain)

                Me.Invoke(oDelegate, Obj)
            Catch ex As Exception
            End Try
        Else
            Try
                If tmrMain.Enabled = False Then tmrMain.Enabled = True
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Moves the grid to the row found by the last seek. It reads the seek info stored by
    ''' _ThreadSearch and clears the pending-search flag before anything else.
    ''' </summary>
    Private Sub _Execute_SearchFindRow()
        Dim vSeekInfo As S_SeekInfo
        Dim iColumn As Integer
        Dim bMemoryActivate As Boolean

        vSeekInfo = stPrivate.oAsyncSearch.oSeekInfo

        stPrivate.oAsyncSearch.bSearch = False

        bMemoryActivate = Me._Activate
        ' _Activate is held false while the grid moves and is restored afterwards even when a step
        ' fails, because the restore sits outside the Try.
        Me._Activate = False
        Try
            ' An iRow below 0 means no row was found, and nothing moves.
            If vSeekInfo.iRow >= 0 Then
                ' The found row is scrolled to the top first. The current cell then goes to the
                ' first visible column at or after the seek column; if all of those are hidden,
                ' the current cell is left unchanged.
                FirstDisplayedScrollingRowIndex = vSeekInfo.iRow
                For iColumn = vSeekInfo.iColumn To Columns.Count - 1
                    'Cerca la prima colonna visibile
                    If Columns(iColumn).Visible Then
                        CurrentCell = Rows(vSeekInfo.iRow).Cells(iColumn)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Me._Activate = bMemoryActivate
    End Sub

#End Region


#Region "Public Function"

    ''' <summary>
    ''' Appends the fixed filter to a caller's expression with "and", wrapped in parentheses. With
    ''' _SqlFilter "Id&gt;0", "" gives "(Id&gt;0)" and "Name LIKE 'a%'" gives "Name LIKE 'a%' and
    ''' (Id&gt;0)"; with no fixed filter the input comes back unchanged.
    ''' </summary>
    Public Function _Filter(ByVal Filter As String) As String
        _Filter = Filter
        If Not String.IsNullOrEmpty(_SqlFilter) Then
            If Not String.IsNullOrEmpty(_Filter) Then
                _Filter &= " and "
            End If
            _Filter &= "(" & _SqlFilter & ")"
        End If
    End Function

#End Region

#Region "Public Sub - oView"

    ''' <summary>
    ''' Asks for a view name and saves the view through _Perform_ViewSave. Each caption falls back
    ''' to an English default when its oText entry is empty, and the name of the view in use is
    ''' passed to the dialog.
    ''' </summary>
    Public Sub _btnViewSave_Click(ByVal sender As Object)
        Dim vForm As New ElreFen._Forms.Description
        Dim sSelectedName As String
        Dim bOk As Boolean

        Try
            sSelectedName = Me.stPrivate.oView.Used

            bOk = vForm._Show(If(String.IsNullOrEmpty(oText(EnumGridText.View)), "View", oText(EnumGridText.View)), _
                              If(String.IsNullOrEmpty(oText(EnumGridText.View_Button_Cancel)), "Cancel", oText(EnumGridText.View_Button_Cancel)), _
                              If(String.IsNullOrEmpty(oText(EnumGridText.View_Button_Save)), "Save", oText(EnumGridText.View_Button_Save)), _
                              sSelectedName)
            ' Nothing is saved when the dialog returns false or the name is empty; after saving,
            ' _ViewUsed is set from _GetFileName of the name and the buttons are updated.
            If bOk Then
                If Not String.IsNullOrEmpty(sSelectedName) Then
                    'View Modificata
                    _Perform_ViewSave(sSelectedName)
                    _ViewUsed = _GetFileName(sSelectedName, False)

                    _ShowHideButton(True)
                End If
            End If
        Catch ex As Exception
        End Try
        sSelectedName = Nothing
        vForm = Nothing
    End Sub

    ''' <summary>
    ''' Attaches or detaches a DataView for virtual mode. Nothing turns virtual mode off; otherwise
    ''' the lower-cased column names of the view's table are stored, virtual mode is turned on and
    ''' RowCount is set to the view's Count.
    ''' </summary>
    Public Sub _MemoryDS(ByVal value As DataView)
        Me.stPrivate.MemoryDS = value
        If value Is Nothing Then
            Me.VirtualMode = False
        Else
            Try
                ' The column name list is cleared first, so attaching another view does not keep
                ' the old names.
                Me.stPrivate.MemoryDS_Column.Clear()
                If value IsNot Nothing Then
                    Dim iColumn As Integer
                    Dim oTable As DataTable = value.Table

                    For iColumn = 0 To oTable.Columns.Count - 1
                        Me.stPrivate.MemoryDS_Column.Add(oTable.Columns(iColumn).ColumnName.ToLower)
                    Next
                    oTable = Nothing
                End If
            Catch ex As Exception
            End Try

            Me.VirtualMode = True
            ' RowCount goes to 0 before the new Count, so every row is requested again even when
            ' the count is unchanged.
            Me.RowCount = 0
            Me.RowCount = Me.stPrivate.MemoryDS.Count
        End If
    End Sub

    ''' <summary>
    ''' Shows a popup menu of saved views and applies the one picked. Entry keys are "DEFAULT" for
    ''' the default layout and the file's array index as text for each saved view; the entry for the
    ''' view in use is checked, compared without case.
    ''' </summary>
    Public Sub _btnViewLoad_Click(ByVal sender As Object)
        Dim bCheck As Boolean
        Dim sTmp As String
        Dim iCount As Integer
        Dim vFile() As String = New String() {}
        Dim vForm As New WelsaLio_GP._Menu.CMenu
        Dim bMemoryFreezeSaveView As Boolean

        _FileViewList(vFile)

        ' The default entry is checked when no view is in use.
        bCheck = String.IsNullOrEmpty(Me.stPrivate.oView.Used)
        ' The default entry is always added, so the menu always has at least one item. Its caption
        ' is read outside any Try, so oText must be long enough here too.
        vForm._Add("DEFAULT", If(String.IsNullOrEmpty(oText(EnumGridText.View_Default)), "<Default>", oText(EnumGridText.View_Default)), bCheck)

        If vFile.Length > 0 Then vForm._AddSeparator()
        For iCount = 0 To vFile.Length - 1
            sTmp = _GetFileName(vFile(iCount), False)
            bCheck = (String.Compare(Me.stPrivate.oView.Used, sTmp, True) = 0)
            vForm._Add(iCount.ToString, sTmp, bCheck)
            sTmp = Nothing
        Next

        If vForm._MaxElement > 0 Then
            ' The menu opens below the sender at its own height, so sender must expose Height.
            If vForm._Show(sender, 0, sender.Height) Then
                sTmp = vForm._SelectedItem

                If Not String.IsNullOrEmpty(sTmp) Then
                    ' FreezeSaveView is lifted while _ViewUsed is set and then put back, and
                    ' bFreezeLastFile is raised during the switch. Afterwards the last file is
                    ' saved only if saving is not frozen and a last-file name exists.
                    bMemoryFreezeSaveView = Me.stPrivate.FreezeSaveView
                    Me.stPrivate.FreezeSaveView = False
                    'Salvataggio Ultimo File View Automatico Disattivato
                    Me.stPrivate.oView.bFreezeLastFile = True

                    If sTmp = "DEFAULT" Then
                        _ViewUsed = ""
                    Else
                        ' A key that is not a number falls back to index 0.
                        If Not Integer.TryParse(sTmp, iCount) Then iCount = 0
                        _ViewUsed = _GetFileName(vFile(iCount), False)
                    End If

                    Me.stPrivate.FreezeSaveView = bMemoryFreezeSaveView
                    If Not Me.stPrivate.FreezeSaveView Then
                        If Not String.IsNullOrEmpty(_ViewLastFile) Then
                            'Salvataggio Ultimo File View Automatico
                            _Perform_SaveLastFile()
                        End If
                    End If

                    'Salvataggio Ultimo File View Automatico Attivo con il metodo DIFFERENTE
                    Me.stPrivate.oView.bFreezeLastFile = False
                End If
            End If
        End If

        sTmp = Nothing
        vFile = Nothing

        vForm.Dispose()
        vForm = Nothing
    End Sub

    ''' <summary>
    ''' Offers the saved views, plus a "LAST" entry for the last-used file when _ViewLastFile is
    ''' set, and deletes the one picked after a Yes/No confirmation.
    ''' </summary>
    Public Sub _btnViewDelete_Click(ByVal sender As Object)
        Dim bDelete As Boolean
        Dim sViewName As String = ""
        Dim bCheck As Boolean
        Dim iCount As Integer
        Dim iMaxCount As Integer
        Dim sTmp As String = ""
        Dim sFileDelete As String = ""
        Dim sNameDelete As String = ""
        Dim vFile() As String = New String() {}
        Dim vForm As New WelsaLio_GP._Menu.CMenu

        _FileViewList(vFile)

        If Not String.IsNullOrEmpty(_ViewLastFile) Then
            vForm._Add("LAST", If(String.IsNullOrEmpty(oText(EnumGridText.View_Last)), "<Last>", oText(EnumGridText.View_Last)))
            ' The separator appears only when both the last-file entry and saved views are listed.
            If vFile.Length > 0 Then vForm._AddSeparator()
        End If

        iMaxCount = vFile.Length - 1
        For iCount = 0 To iMaxCount
            sTmp = _GetFileName(vFile(iCount), False)
            bCheck = (String.Compare(Me.stPrivate.oView.Used, sTmp, True) = 0)
            vForm._Add(iCount, sTmp, bCheck)
            sTmp = Nothing
        Next

        ' With no last file and no saved view files, no menu is shown.
        If vForm._MaxElement > 0 Then
            If vForm._Show(sender, 0, sender.Height) Then
                sViewName = vForm._SelectedItem

                Select Case sViewName
                    Case "LAST"
                        ' The last file is named without an extension, so ".xml" is added; list
                        ' entries are used exactly as _FileViewList returned them.
                        sFileDelete = _ViewLastFile & ".xml"
                        sNameDelete = If(String.IsNullOrEmpty(oText(EnumGridText.View_Last)), "<Last>", oText(EnumGridText.View_Last))
                        bDelete = True
                    Case Else
                        ' A key that is not a number, or that is out of range, leaves bDelete
                        ' false, and nothing is deleted.
                        If Not Integer.TryParse(sViewName, iCount) Then iCount = -1
                        If (iCount >= 0) AndAlso (iCount < vFile.Length) Then
                            sFileDelete = vFile(iCount)
                            sNameDelete = _GetFileName(sFileDelete, False)
                            bDelete = True
                        End If
                End Select

                If bDelete Then
                    If ElreFen._Forms.MsgBox._Question(If(String.IsNullOrEmpty(oText(EnumGridText.View_Question_Delete)), "Delete", oText(EnumGridText.View_Question_Delete)) & " " & sNameDelete, 1, _
                                        If(String.IsNullOrEmpty(oText(EnumGridText.View_Question_Yes)), "Yes", oText(EnumGridText.View_Question_Yes)), _
                                        If(String.IsNullOrEmpty(oText(EnumGridText.View_Question_No)), "No", oText(EnumGridText.View_Question_No)), _
                                        "", "", "", If(String.IsNullOrEmpty(oText(EnumGridText.View)), "View", oText(EnumGridText.View)), 0) = Windows.Forms.DialogResult.Yes Then

                        _Delete(sFileDelete)

                        Select Case sViewName
                            Case "LAST"
                                'Cancello l'ultimo file, quindi lo rimpiazzo allo stesso modo con cui sarà creato allo start
                                _Execute_ViewUsed(Me.stPrivate.oView.Used)
                                'Memorizzo il file di start
                                _Perform_SaveLastFile()
                            Case Else
                                ' _ViewUsed is cleared only when it equals the deleted view's name
                                ' exactly, case included.
                                If String.Compare(_ViewUsed, sNameDelete) = 0 Then _ViewUsed = ""
                        End Select
                        _ShowHideButton(True)
                    End If
                End If
            End If
        End If
        vFile = Nothing
        vForm.Dispose()
        vForm = Nothing

        sNameDelete = Nothing
        sFileDelete = Nothing
        sViewName = Nothing
    End Sub

    ''' <summary>
    ''' Fills vArray with the .xml files of the view folder; on any error vArray keeps what the
    ''' caller passed, which both callers set to an empty array.
    ''' </summary>
    Private Sub _FileViewList(ByRef vArray() As String)
        Try
            _List(_BackslashAdd(_ViewFolder) & "*.xml", vArray)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Public Sub - oXmlTab"

    ''' <summary>
    ''' Parses a sort string into S_GridSortField items appended to oField, which is not cleared
    ''' first. Items are split on commas and trimmed; a trailing ASC, ASCENDING, DESC or DESCENDING
    ''' in any case sets the order and is removed; an item without a suffix is ascending. Example:
    ''' "Name DESC, City" gives ("Name", Descending) then ("City", Ascending).
    ''' </summary>
    Private Sub _SortStringToList(ByVal sSortField As String, ByRef oField As List(Of S_GridSortField))
        Dim sSortItem As String = ""
        Dim iPosition As Integer
        Dim iFind As Integer
        Dim vGridSortField As New S_GridSortField
        Dim oList() As String = New String() {}
        ' Suffix table: each Fieldname holds a suffix with its leading space, so a field named
        ' e.g. "XDESC" keeps its name and ascending order.
        Dim vSortLocal(3) As S_GridSortField

        ' An empty or Nothing sort string adds nothing.
        If Not String.IsNullOrEmpty(sSortField) Then
            With vSortLocal(0)
                .Fieldname = " DESCENDING"
                .iSortOrder = SortOrder.Descending
            End With
            With vSortLocal(1)
                .Fieldname = " DESC"
                .iSortOrder = SortOrder.Descending
            End With
            With vSortLocal(2)
                .Fieldname = " ASCENDING"
                .iSortOrder = SortOrder.Ascending
            End With
            With vSortLocal(3)
                .Fieldname = " ASC"
                .iSortOrder = SortOrder.Ascending
            End With

            oList = sSortField.Split(","c)
            For iPosition = 0 To oList.Length - 1
                If Not String.IsNullOrEmpty(oList(iPosition)) Then
                    sSortItem = oList(iPosition).Trim
                    If Not String.IsNullOrEmpty(sSortItem) Then
                        vGridSortField.iSortOrder = SortOrder.Ascending
                        vGridSortField.Fieldname = sSortItem

                        ' Only the item is upper-cased because the table is already upper-case, so
                        ' "name desc" matches " DESC".
                        iFind = Array.FindIndex(vSortLocal, Function(vItem As S_GridSortField) sSortItem.ToUpper.EndsWith(vItem.Fieldname))
                        If iFind >= 0 Then
                            vGridSortField.iSortOrder = vSortLocal(iFind).iSortOrder
                            ' The suffix length is cut from the original item and the rest
                            ' trimmed, so "Name  DESC" gives "Name".
                            vGridSortField.Fieldname = sSortItem.Remove(sSortItem.Length - vSortLocal(iFind).Fieldname.Length).Trim
                        End If

                        'Aggiungo alla Collezione
                        If Not String.IsNullOrEmpty(vGridSortField.Fieldname) Then
                            oField.Add(vGridSortField)
                        End If
                    End If
                    sSortItem = Nothing
                End If
            Next
        End If

        vSortLocal = Nothing
        sSortItem = Nothing

        oList = Nothing
    End Sub
#End Region

#Region "Public Function - Add Row"
    ''' <summary>
    ''' Adds a row through the bound DataView: AddNew starts it, each name in oField gets the value
    ''' at the same index of oValue, and EndEdit commits it. Returns the underlying DataRow, or
    ''' Nothing when any step throws; oValue needs at least as many items as oField.
    ''' </summary>
    Public Function _RowAdd(ByVal oField As List(Of String), ByVal oValue As List(Of Object)) As DataRow
        Dim oRowView As DataRowView = Nothing
        Dim iPosition As Integer

        Try
            oRowView = _DataSource.AddNew

            For iPosition = 0 To oField.Count - 1
                ' Columns are looked up by name on the row view, so an unknown name throws and
                ' lands in the Catch.
                oRowView(oField(iPosition)) = oValue(iPosition)
            Next
            oRowView.EndEdit()
            ' Mono's DataView tells the grid of the new row at AddNew and again at EndEdit: the
            ' grid is laid on the view again so that it holds each row once.
            If Rows.Count > _DataSource.Count Then CType(BindingContext(_DataSource), CurrencyManager).Refresh()

            _RowAdd = oRowView.Row
        Catch ex As Exception
            ' The pending row of AddNew is dropped, or the next EndEdit would commit it too.
            If oRowView IsNot Nothing Then oRowView.CancelEdit()
            _RowAdd = Nothing
        End Try
        oRowView = Nothing

    End Function

    ''' <summary>
    ''' Adds a row with no field set, so every column keeps the default the table gives a new row.
    ''' </summary>
    Public Function _RowAdd() As DataRow
        Dim oField As New List(Of String)
        Dim oValue As New List(Of Object)

        _RowAdd = _RowAdd(oField, oValue)
        oField.Clear()
        oValue.Clear()
        oField = Nothing
        oValue = Nothing
    End Function

    ''' <summary>
    ''' Adds a row with one Int64 field set; an empty field name adds a row with no field set, as
    ''' the parameterless overload does.
    ''' </summary>
    Public Function _RowAdd(ByVal sField As String, ByVal lValue As Int64) As DataRow
        Dim oField As New List(Of String)
        Dim oValue As New List(Of Object)

        If Not String.IsNullOrEmpty(sField) Then
            oField.Add(sField)
            oValue.Add(lValue)
        End If

        _RowAdd = _RowAdd(oField, oValue)
        oField.Clear()
        oValue.Clear()
        oField = Nothing
        oValue = Nothing
    End Function
#End Region

End Class
End Namespace
