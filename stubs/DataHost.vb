' Stand-in for the data host: an HttpListener on 127.0.0.1 at the port it is given. It serves
' data/CurrencyDefs.xml and answers a time-series query from data/series.txt: the table's rows
' inside the dates, the last N of them, between a <rows> and a </rows> line. A time stored without
' seconds is sent without seconds and milliseconds, as minute bars are.
Namespace StandInServers

    Public Class DataHost
        Private ReadOnly _listener As New Net.HttpListener
        Private ReadOnly _folder As String = IO.Path.Combine(AppContext.BaseDirectory, "data")

        Public Sub New(ByVal port As Integer)
            _listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            _listener.Start()
            Dim worker As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
            worker.Start()
        End Sub

        ''' <summary>A port on 127.0.0.1 that nothing listens on now.</summary>
        Public Shared Function FreePort() As Integer
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            Return port
        End Function

        Private Sub Serve()
            Do
                Dim context As Net.HttpListenerContext = _listener.GetContext()
                Try
                    Dim reply As String = Nothing
                    Select Case context.Request.Url.AbsolutePath
                        Case "/CurrencyDefs.xml"
                            reply = IO.File.ReadAllText(IO.Path.Combine(_folder, "CurrencyDefs.xml"))
                        Case "/series"
                            reply = Series(context.Request.QueryString)
                    End Select
                    If reply Is Nothing Then
                        context.Response.StatusCode = 404
                    Else
                        Dim body As Byte() = Text.Encoding.UTF8.GetBytes(reply)
                        context.Response.OutputStream.Write(body, 0, body.Length)
                    End If
                Catch ex As Exception
                    context.Response.StatusCode = 400
                End Try
                context.Response.Close()
            Loop
        End Sub

        ''' <summary>The query names the table (rate), the number of rows (bars) and, optionally, the dates (from, to).</summary>
        Private Function Series(ByVal query As Specialized.NameValueCollection) As String
            Const DateForm As String = "yyyyMMdd'T'HH:mm:ss.fff"
            Dim rows = From line In IO.File.ReadLines(IO.Path.Combine(_folder, "series.txt"))
                       Let fields = line.Split(","c)
                       Where fields(0) = query("rate")
                       Select Time = DateTime.ParseExact(fields(1), {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None),
                              Stamp = If(fields(1).Length > 16, "yyyy  MM  dd  HH  mm  ss  fff", "yyyy  MM  dd  HH  mm"), Prices = fields.Skip(2)
            If query("from") IsNot Nothing Then
                Dim first As DateTime = DateTime.ParseExact(query("from"), DateForm, Globalization.CultureInfo.InvariantCulture)
                Dim last As DateTime = DateTime.ParseExact(query("to"), DateForm, Globalization.CultureInfo.InvariantCulture)
                rows = rows.Where(Function(row) row.Time >= first AndAlso row.Time <= last)
            End If
            Dim reply As New Text.StringBuilder("<rows>" & vbLf)
            For Each row In rows.TakeLast(CInt(query("bars")))
                reply.Append(row.Time.ToString(row.Stamp) & "~!@" & String.Join("~!@", row.Prices) & vbLf)
            Next
            Return reply.Append("</rows>" & vbLf).ToString()
        End Function
    End Class

End Namespace
