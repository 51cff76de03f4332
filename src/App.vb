Imports System.Net.Http
Imports System.IO.Compression
Imports System.Text.Json
Imports System.Windows.Threading

Partial Public Class App
End Class
