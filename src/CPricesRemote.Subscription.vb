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

    Private _subscriptions As Dictionary(Of String, SubscriptionEntry)
    Private _isDisconnected As Boolean

    ''' <summary>
    ''' Takes one queued SubscriptionEntry as Object; a null entry returns before anything is timed
    ''' or logged.
    ''' </summary>
    Private Sub ProcessSubscription(ByVal [as] As Object)
        Dim x As SubscriptionEntry = [as]

        Dim y As MidebexLogger.Benchmarker = New MidebexLogger.Benchmarker

        Dim bPriceReady As Boolean = False
        Dim bSettingsReady As Boolean = False

        Dim sStatus As String = ""

        If x Is Nothing Then Return

        y.Mark(s(20136))

        Try
            Dim fullName As String = x.Source

            ' A failed or throwing symbol lookup is ignored, so the status keeps the raw Source as
            ' the name.
            Try
                Dim symbol As ISymbol = GetAllSymbols()(x.Source)
                If symbol IsNot Nothing Then
                    fullName = symbol.SymbolLongName
                End If
            Catch

            End Try

            sStatus = String.Format(s(20137), fullName, If(String.IsNullOrEmpty(x.Key), "", " (subscribe for site " + x.Key + ")"))

            Dim sSResult As String = Nothing
            Dim sPResult As String = Nothing

            ' With no server or while disconnected both flags stay False, and the attempt is still
            ' recorded below as not ready.
            If Not RemoteServer() Is Nothing And (Not _isDisconnected) Then

                If Not String.IsNullOrEmpty(x.Key) Then

                    If x.IsSuppressed = False Then

                        Try
                            y.Mark(s(7236))

                            Try
                                sSResult = RemoteServer().SubscribeCompanySettings(CInt(x.Key), x.Source)
                            Finally
                                y.Mark(s(7236))
                            End Try

                            ' An empty settings result leaves bPriceReady False, which skips the
                            ' symbol subscription.
                            If (Not String.IsNullOrEmpty(sSResult)) Then

                                bPriceReady = True

                                y.Mark(s(3551))

                                Try
                                    cbSettingsUpdate(CInt(x.Key), x.Source, sSResult)
                                Finally
                                    y.Mark(s(3551))
                                End Try
                            End If
                        Catch ex As Exception
                            ' If cbSettingsUpdate throws, bPriceReady is already True, so the
                            ' symbol subscription still runs.
                            MyBase.WriteExceptionEntry(String.Format(s(15094), sStatus), ex, MidebexLogger.LogLevel.Normal, Nothing)
                            sSResult = Nothing
                        End Try
                    Else
                        ' A suppressed entry skips the server call but still counts as ready, so
                        ' the symbol step goes ahead.
                        bPriceReady = True
                        sStatus += s(85810633)
                    End If
                Else
                    bPriceReady = True
                End If

                If bPriceReady Then

                    If x.BypassRequested = False Then

                        Try
                            y.Mark(s(7245))
                            Try

                                sPResult = RemoteServer().SubscribeSymbol(x.Source)

                            Finally
                                y.Mark(s(4069))
                            End Try

                            If (Not String.IsNullOrEmpty(sPResult)) Then
                                bSettingsReady = True

                                y.Mark(s(2569))
                                Try
                                    cbPriceUpdate(x.Source, sPResult)
                                Finally
                                    y.Mark(s(1659))
                                End Try
                            End If
                        Catch ex As Exception
                            MyBase.WriteExceptionEntry(String.Format(s(15094), sStatus), ex, MidebexLogger.LogLevel.Normal, Nothing)
                        End Try
                    Else
                        bSettingsReady = True
                        sStatus += s(2056376035)
                    End If
                End If
            End If

            ' Recording the attempt and storing the entry share one lock, so others locking this
            ' SyncRoot see both or neither.
            SyncLock CType(_subscriptions, ICollection).SyncRoot
                x.RecordAttempt(bPriceReady, bSettingsReady)

                _subscriptions.SetValueThreaded(x.Source, x)
            End SyncLock

            If x.IsSuppressed And x.BypassRequested Then

                sStatus += s(7459)

            Else
                If x.IsSuppressed Then
                    sStatus += s(7410)
                Else
                    sStatus += s(9450)
                End If

                ' The count is read after RecordAttempt; 1 gets no suffix, any other count such as
                ' 3 gets s(16444).
                Dim iRemaining As Integer = x.AttemptCount
                sStatus += String.Format(s(7406), iRemaining, If(iRemaining = 1, "", s(16444)))
            End If
        Finally
            ' On an exception the closing mark still runs, but the summary entry below is not
            ' written.
            y.Mark(s(20136))
        End Try

        Me.WriteEntry(String.Format(s(3143), sStatus, y.AllTagStats()), MidebexLogger.LogLevel.Normal)
    End Sub


End Class
