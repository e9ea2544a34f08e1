' Stand-in for the 3D viewer's player control (AxDS3DVIAPlayerActiveXLib): a plain control that
' shows the file it is given (its name, size and time of last change) instead of rendering it.
Namespace Global.AxDS3DVIAPlayerActiveXLib

    Public Class AxDS3DVIAPlayerActiveX
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Private ReadOnly Info As New Label With {.Dock = DockStyle.Fill}
        Private Loaded As String

        ' The state the form designer saved for the control; the stand-in has none of its own.
        Public Property OcxState As AxHost.State

        Public Sub New()
            Controls.Add(Info)
        End Sub

        ' Loads the file; a missing file throws and the control keeps what it showed.
        Public Property FileName As String
            Get
                Return Loaded
            End Get
            Set(ByVal Value As String)
                Dim Info As New FileInfo(Value)
                If Not Info.Exists Then Throw New FileNotFoundException("No file " & Value, Value)
                Me.Info.Text = Info.Name & vbCrLf & Info.Length & " bytes" & vbCrLf & Info.LastWriteTime
                Loaded = Value
            End Set
        End Property

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
