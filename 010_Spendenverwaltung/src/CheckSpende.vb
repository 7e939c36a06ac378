''' <summary>
''' Checks stored donation rows against the data box web service and records the outcome per row.
''' CheckDonationRows fills one UebermittlungInfo with decrypted credentials and queries
''' WebSoap.CheckDataBox for consecutive seven-day windows covering the last 31 days. It then calls
''' CheckDataBoxDatei for every entry of each successful window, using the entry's applkey. Rows
''' whose MessageRefID equals a returned MsgRefID are marked confirmed or failed through DBLayer.
''' The nested Result type carries each single call's outcome as well as the combined outcome
''' returned to the caller.
''' </summary>
Public Class CheckSpende
    Public Class Result
        Public Property ErrorCode As String
        Public Property ErrorText As String
        ''' <summary>
        ''' Derived and never stored: always the negation of Success.
        ''' </summary>
        Public ReadOnly Property IsError As Boolean
            Get
                Return Not Success
            End Get
        End Property
        Public Property Success As Boolean
        ''' <summary>
        ''' Entries found for one date window; each entry's applkey drives one follow-up per-file
        ''' query.
        ''' </summary>
        Public Property DataBoxResultList As List(Of SpendenWebService.DataboxService.databoxListEntry)
        Public Property MsgRefID As String
        ''' <summary>
        ''' The Datei fields describe the outcome of the per-file query, while Success only reports
        ''' whether the call itself worked.
        ''' </summary>
        Public Property DateiSuccess As Boolean
        Public Property DateiErrorCode As String
        Public Property DateiErrorText As String
        Public Property DataFound As Boolean

        ''' <summary>
        ''' Creating the list here lets CheckDonationRows read DataBoxResultList.Count without a
        ''' null check; both success flags start False.
        ''' </summary>
        Public Sub New()
            Success = False
            DataBoxResultList = New List(Of SpendenWebService.DataboxService.databoxListEntry)
            DateiSuccess = False
        End Sub
        Public Sub New(status As Boolean)
            Me.New()
            Success = status
        End Sub
        ''' <summary>
        ''' Chains through New(status) and New(), so the list is still initialised.
        ''' </summary>
        Public Sub New(status As Boolean, errorCode As String, errorText As String)
            Me.New(status)
            Me.ErrorCode = errorCode
            Me.ErrorText = errorText
        End Sub

        ''' <summary>
        ''' Maps a numeric service return code to its German message; codes -4 to -6 describe the
        ''' date-window rules, and any code not listed gets the generic unknown-error text.
        ''' </summary>
        Public Shared Function GetErrorText(errorCode As Integer) As String
            Dim result As String = ""
            Select Case errorCode
                Case 0
                    result = "Aufruf ok"
                Case -1
                    result = "Die Session ID ist ungültig oder abgelaufen."
                Case -2
                    result = "Der Aufruf des Webservices ist derzeit wegen Wartungsarbeiten nicht möglich."
                Case -3
                    result = "Es ist ein technischer Fehler aufgetreten."
                Case -4
                    result = "ts_zust_von und ts_zust_bis müssen angegeben werden."
                Case -5
                    result = "ts_zust_von darf nicht kleiner als das aktuelle Datum - 31 Tage sein."
                Case -6
                    result = "ts_zust_bis darf nicht größer als ts_zust_von + 7 Tage sein."
                Case Else
                    result = "Es ist ein unbekannter Fehler aufgetreten!"
            End Select

            Return result
        End Function
    End Class

    ''' <summary>
    ''' Request parameters shared by both web service calls; CheckDonationRows reuses one instance
    ''' for every window and every per-file query.
    ''' </summary>
    Public Class UebermittlungInfo
        Public Property TId As String
        Public Property BenId As String
        Public Property Pin As String
        Public Property SessionID As String
        Public Property ErlTyp As String
        Public Property TsZustVon As Date
        Public Property TsZustBis As Date
        Public Property HerstellerId As String
        Public Sub New()
            ErlTyp = "P"
        End Sub
    End Class

    ''' <summary>
    ''' Returns Success True without any web call when rows is Nothing or empty, in which case
    ''' DataFound stays False.
    ''' </summary>
    Public Shared Function CheckDonationRows(rows As List(Of DataRow)) As Result
        Dim result As New Result

        Dim DateiError As Boolean = False
        Dim Error_ As Boolean = False

        If rows IsNot Nothing AndAlso rows.Count > 0 Then
            Try
                Dim uebermittlungsInfo As New UebermittlungInfo
                uebermittlungsInfo.TId = My.Settings.tid
                ' Identifier and PIN are kept encrypted in the settings and decrypted on each run.
                uebermittlungsInfo.BenId = TORTERIO.Crypto.AESCrypto.DecryptByPassword(My.Settings.benid, "abcdef", "zyxwvu")
                uebermittlungsInfo.Pin = TORTERIO.Crypto.AESCrypto.DecryptByPassword(My.Settings.pin, "abcdef", "zyxwvu")
                uebermittlungsInfo.HerstellerId = "HERSTELLER_ID_PLACEHOLDER"

                'Die Daten der letzten 31 Tage werden abgerufen (siehe Checkliste BMF)
                uebermittlungsInfo.ErlTyp = "P"
                ' Example: the windows start at now-31, -24, -17, -10 and -3 days, so five calls
                ' are made; the last window would end at +4 days and is clipped to now.
                Dim min As DateTime = Now.AddDays(-31)
                Dim max As DateTime = Now
                Dim windowFrom As DateTime = min
                Dim windowTo As DateTime = min.AddDays(7)

                Dim TResults As New List(Of CheckSpende.Result)
                Dim TDbResults As New List(Of CheckSpende.Result)
                ' The loop bound is the time taken once at the start, while the clipping below
                ' reads Now again.
                While windowFrom <= max
                    uebermittlungsInfo.TsZustVon = windowFrom
                    uebermittlungsInfo.TsZustBis = windowTo
                    ' Keeps ts_zust_bis from lying in the future; each window is at most seven
                    ' days, which matches the service's -6 rule.
                    If uebermittlungsInfo.TsZustBis > Now Then
                        uebermittlungsInfo.TsZustBis = Now
                    End If
                    Dim res = WebSoap.CheckDataBox(uebermittlungsInfo)
                    TResults.Add(res)
                    ' A failed window marks the whole run as failed, but the remaining windows are
                    ' still queried.
                    If Not res.Success Then Error_ = True

                    windowFrom = windowFrom.AddDays(7)
                    windowTo = windowTo.AddDays(7)
                End While

                'Wurden Informationen zurückgegeben?
                If TResults.Exists(Function(tRes) tRes.DataBoxResultList.Count > 0) Then
                    result.DataFound = True
                End If

                'Zusätzliche Info abrufen (durchsehen)
                For Each res As CheckSpende.Result In TResults
                    ' Only successful windows are followed up, because failed ones have already
                    ' set Error_.
                    If res.Success Then
                        For Each TEntry As SpendenWebService.DataboxService.databoxListEntry In res.DataBoxResultList
                            ' At this point uebermittlungsInfo still holds the dates of the last
                            ' window.
                            Dim TDbResult = WebSoap.CheckDataBoxDatei(uebermittlungsInfo, TEntry.applkey)
                            TDbResults.Add(TDbResult)
                            ' An empty MsgRefID cannot be matched to any row, so it counts as a
                            ' call error.
                            If TDbResult.MsgRefID <> String.Empty Then
                                If TDbResult.Success Then
                                    ' Matches by string comparison of the MessageRefID column; a
                                    ' MsgRefID that matches no row is skipped without an error.
                                    Dim kennocheck_rows = From tRow As DataRow In rows Where tRow.Item("MessageRefID").ToString = TDbResult.MsgRefID
                                    If kennocheck_rows IsNot Nothing AndAlso kennocheck_rows.Count > 0 Then
                                        For Each line As DataRow In kennocheck_rows
                                            If TDbResult.DateiSuccess Then
                                                'Spende wurde von BMF erfolgreich bestätigt!
                                                DBLayer.SpendeBMFErfolgreich(DBLayer.DataSource, line("UID"))
                                            Else
                                                ' A rejected donation sets only DateiError, not
                                                ' Error_, so the call itself can still report
                                                ' success.
                                                DateiError = True
                                                'Spende hat einen Fehler geliefert
                                                DBLayer.SpendeBMFFehler(DBLayer.DataSource, line("UID"), TDbResult.DateiErrorText)
                                            End If


                                        Next
                                    End If
                                Else
                                    Error_ = True
                                End If
                            Else
                                Error_ = True
                            End If
                        Next

                    End If
                Next

                ' Combines the flags collected across all calls into the single returned result.
                result.DateiSuccess = Not DateiError
                result.Success = Not Error_

                ' DateiErrorText is not assigned earlier on this path, so the text comes from the
                ' first per-file result that has one.
                If Not result.DateiSuccess AndAlso result.DateiErrorText = String.Empty Then
                    Dim tDateiErrorResult = TDbResults.Find(Function(tDbDResult) tDbDResult.DateiErrorText <> String.Empty)
                    If tDateiErrorResult IsNot Nothing Then
                        result.DateiErrorText = tDateiErrorResult.DateiErrorText
                    End If
                End If
                ' Only window results are searched for ErrorText; per-file errors are not copied
                ' into this field.
                If Not result.Success AndAlso result.ErrorText = String.Empty Then
                    Dim tErrorResult = TResults.Find(Function(tDbResult) tDbResult.ErrorText <> String.Empty)
                    If tErrorResult IsNot Nothing Then
                        result.ErrorText = tErrorResult.ErrorText
                    End If
                End If
            Catch ex As Exception
                ' Database updates that were already made for earlier rows stay in place; only the
                ' returned flags reflect the failure.
                result.Success = False
                result.ErrorText = ex.ToString
                DBLayer.Log("Fehler beim Überprüfen der Spende!", "CheckSpende", ex, DBLayer.LogType.Info, True)
            End Try
        Else
            result.Success = True
        End If

        Return result
    End Function

End Class
