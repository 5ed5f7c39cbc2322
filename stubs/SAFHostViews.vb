' Stand-ins for the host program's ScriptProxy and SAFCompNET libraries (not to be had): the view
' proxy writes the commands it gets to the console; the message window is a plain form.
Imports System.Windows.Forms

Namespace ScriptProxy
    Public Class SAFSBEproxy
        Public Property Parent As SAFSBEproxy

        Public Sub CmdPost(Command As String, Wait As Boolean)
            Console.WriteLine("CmdPost " & Command)
        End Sub

        Public Sub CmdExecute(Command As String, Args As Object, Wait As Boolean)
            Console.WriteLine("CmdExecute " & Command)
        End Sub
    End Class
End Namespace

Namespace SAFCompNET
    Public Class frmImpMessagesBase
        Inherits Form
        Private ReadOnly mText As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}

        Public Sub New()
            Text = "Messages"
            Controls.Add(mText)
        End Sub

        Public Property Messages As String
            Get
                Return mText.Text
            End Get
            Set(value As String)
                mText.Text = value
            End Set
        End Property
    End Class
End Namespace
