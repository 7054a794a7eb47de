Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows.Forms
Imports NUnit.Framework

' Closes the real message boxes that the library's error paths open, and records their titles so
' a test can tell which dialog the code raised.
<SetUpFixture>
Public Class Dialoghi
    Public Shared Titoli As New ConcurrentQueue(Of String)
    Private Shared fine As Boolean

    <OneTimeSetUp>
    Public Sub Avvia()
        Dim t As New Thread(AddressOf Chiudi)
        t.IsBackground = True
        t.Start()
    End Sub

    <OneTimeTearDown>
    Public Sub Ferma()
        fine = True
    End Sub

    Private Shared Sub Chiudi()
        Do Until fine
            Thread.Sleep(100)
            Try
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    Titoli.Enqueue(f.Text)
                    f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                Next
            Catch ex As InvalidOperationException
            End Try
        Loop
    End Sub

    ''' <summary>Empties the record before a step whose dialogs a test checks.</summary>
    Public Shared Sub Azzera()
        Dim t As String = Nothing
        While Titoli.TryDequeue(t)
        End While
    End Sub

    ''' <summary>The distinct titles raised since the last Azzera.</summary>
    Public Shared Function Visti() As String()
        Return Titoli.Distinct().ToArray()
    End Function

    ''' <summary>A fresh empty working folder.</summary>
    Public Shared Function Cartella() As String
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), "normebex_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function
End Class
