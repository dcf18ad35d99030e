Imports System
Imports System.ComponentModel
Imports System.IO.Ports
Imports Newtonsoft.Json.JsonTextWriter
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Windows.Forms
Imports System.IO.MemoryStream
Imports System.Net.Sockets

Partial Public Class Form1
    Inherits Form

    'Required by the Windows Form Designer

End Class
