Imports System.Threading

''' <summary>
''' STAND-IN for the DataReceived event of System.IO.Ports.SerialPort, which Mono never raises:
''' while the port is open, a reader thread raises DataReceived whenever bytes wait to be read.
''' Compiled into daldavo, where ComPortMgr's SerialPort binds to it before the imported
''' System.IO.Ports one. SerialDataReceivedEventArgs has no public constructor; the handler does
''' not read it, so Nothing is passed.
''' </summary>
Public Class SerialPort
    Inherits System.IO.Ports.SerialPort

    Public Shadows Event DataReceived As System.IO.Ports.SerialDataReceivedEventHandler

    Public Shadows Sub Open()
        MyBase.Open()
        Dim watcher As New Thread(AddressOf watch)
        watcher.IsBackground = True
        watcher.Start()
    End Sub

    Private Sub watch()
        Try
            While IsOpen
                If BytesToRead > 0 Then
                    RaiseEvent DataReceived(Me, Nothing)
                Else
                    Thread.Sleep(20)
                End If
            End While
        Catch ex As Exception
            ' The port was closed under the reader.
        End Try
    End Sub
End Class
