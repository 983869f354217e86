' Runs one subscription attempt for a SubscriptionEntry that arrives as an Object. The company
' settings for entry.Key are subscribed first and the symbol's prices second, both through
' RemoteServer, and each non-empty reply goes to cbSettingsUpdate or cbPriceUpdate. The settings
' step gates the price step, and an entry with no Key goes straight to prices. Both outcome flags
' are then recorded on the entry, which is stored back into _subscriptions under that dictionary's
' SyncRoot, and a status line with the benchmark timings is logged.
Imports MelneVioInterfaces
Imports MibeVanRemotingClient
Imports MelneVio.MelneVioLib
Imports Belikov.Common.ThreadProcessing
Imports MelneVio.CModuleHelpers
Imports Belikov.Common
Imports Belikov.GenuineChannels.Logging
Imports Belikov.GenuineChannels.TransportContext
Imports System.Runtime.CompilerServices
Imports MidebexLogger

Partial Public Class CPricesRemote
    Inherits MibeVanRemotingClient.MibeVanRemotingClient

    ''' <summary>
    ''' Keyed by symbol. The update here runs under the ICollection SyncRoot, so other code touching
    ''' the dictionary has to take the same lock.
    ''' </summary>
    Private _subscriptions As Dictionary(Of String, SubscriptionEntry)
    ''' <summary>
    ''' While True, no remote call is made, so both flags stay False and RecordAttempt gets a failed
    ''' attempt.
    ''' </summary>
    Private _isDisconnected As Boolean

    ''' <summary>
    ''' state is converted implicitly to SubscriptionEntry, so any other object type throws here
    ''' before the Nothing check runs.
    ''' </summary>
    Private Sub ProcessSubscription(ByVal state As Object)
        Dim entry As SubscriptionEntry = state

        Dim benchmark As MidebexLogger.Benchmarker = New MidebexLogger.Benchmarker

        Dim bSettingsReady As Boolean = False
        Dim bPriceReady As Boolean = False

        Dim sStatus As String = ""

        ' A Nothing entry returns before any benchmark mark or log line is written.
        If entry Is Nothing Then Return

        benchmark.Mark(s(20136))

        Try
            Dim fullName As String = entry.Symbol

            ' A failed or throwing symbol lookup is ignored, so the status keeps the raw symbol as
            ' the name.
            Try
                Dim symbol As ISymbol = GetAllSymbols()(entry.Symbol)
                If symbol IsNot Nothing Then
                    fullName = symbol.SymbolLongName
                End If
            Catch

            End Try

            sStatus = String.Format(s(20137), fullName, If(String.IsNullOrEmpty(entry.Key), "", " (subscribe for site " + entry.Key + ")"))

            Dim sSResult As String = Nothing
            Dim sPResult As String = Nothing

            ' If there is no server or the client is disconnected, everything down to the lock is
            ' skipped. The entry is still recorded, with both flags False.
            If Not RemoteServer() Is Nothing And (Not _isDisconnected) Then

                ' A Key that is not numeric makes CInt throw below. The Catch logs it and leaves
                ' bSettingsReady False, so that attempt makes no price subscription.
                If Not String.IsNullOrEmpty(entry.Key) Then

                    If entry.SettingsSubscribed = False Then

                        Try
                            benchmark.Mark(s(7236))

                            Try
                                sSResult = RemoteServer().SubscribeCompanySettings(CInt(entry.Key), entry.Symbol)
                            Finally
                                benchmark.Mark(s(7236))
                            End Try

                            ' An empty settings result leaves bSettingsReady False, which skips the
                            ' symbol subscription.
                            If (Not String.IsNullOrEmpty(sSResult)) Then

                                bSettingsReady = True

                                benchmark.Mark(s(3551))

                                Try
                                    cbSettingsUpdate(CInt(entry.Key), entry.Symbol, sSResult)
                                Finally
                                    benchmark.Mark(s(3551))
                                End Try
                            End If
                        Catch ex As Exception
                            ' If cbSettingsUpdate throws, bSettingsReady is already True, so the
                            ' symbol subscription still runs.
                            MyBase.WriteExceptionEntry(String.Format(s(15094), sStatus), ex, MidebexLogger.LogLevel.Normal, Nothing)
                            sSResult = Nothing
                        End Try
                    Else
                        ' Settings already subscribed skip the server call but still count as
                        ' ready, so the symbol step goes ahead.
                        bSettingsReady = True
                        sStatus += s(85810633)
                    End If
                Else
                    bSettingsReady = True
                End If

                ' Prices are subscribed only after settings are ready, whether they were freshly
                ' subscribed, already subscribed, or not needed because the Key is empty.
                If bSettingsReady Then

                    If entry.PriceSubscribed = False Then

                        Try
                            benchmark.Mark(s(7245))
                            Try

                                sPResult = RemoteServer().SubscribeSymbol(entry.Symbol)

                            Finally
                                benchmark.Mark(s(4069))
                            End Try

                            If (Not String.IsNullOrEmpty(sPResult)) Then
                                bPriceReady = True

                                benchmark.Mark(s(2569))
                                Try
                                    cbPriceUpdate(entry.Symbol, sPResult)
                                Finally
                                    benchmark.Mark(s(1659))
                                End Try
                            End If
                        Catch ex As Exception
                            ' If the remote call failed, bPriceReady stays False. If cbPriceUpdate
                            ' threw, the flag is already True.
                            MyBase.WriteExceptionEntry(String.Format(s(15094), sStatus), ex, MidebexLogger.LogLevel.Normal, Nothing)
                        End Try
                    Else
                        bPriceReady = True
                        sStatus += s(2056376035)
                    End If
                End If
            End If

            ' Recording the attempt and writing the entry back both happen inside one lock, so
            ' readers of _subscriptions never see one done without the other.
            SyncLock CType(_subscriptions, ICollection).SyncRoot
                entry.RecordAttempt(bSettingsReady, bPriceReady)

                _subscriptions.SetValueThreaded(entry.Symbol, entry)
            End SyncLock

            ' The status is built from the entry's own flags after RecordAttempt, not from the
            ' local ready flags.
            If entry.SettingsSubscribed And entry.PriceSubscribed Then

                sStatus += s(7459)

            Else
                If entry.SettingsSubscribed Then
                    sStatus += s(7410)
                Else
                    sStatus += s(9450)
                End If

                ' The count decides the plural: exactly 1 adds no suffix, and any other count adds
                ' one.
                Dim iAttempts As Integer = entry.AttemptCount
                sStatus += String.Format(s(7406), iAttempts, If(iAttempts = 1, "", s(16444)))
            End If
        Finally
            ' The closing mark runs even when an exception escapes. In that case the final
            ' WriteEntry below is not reached.
            benchmark.Mark(s(20136))
        End Try

        Me.WriteEntry(String.Format(s(3143), sStatus, benchmark.AllTagStats()), MidebexLogger.LogLevel.Normal)
    End Sub


End Class
