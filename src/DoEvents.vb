' Class is a wrapper around DoEvents function so RC code will compile without exposing DoEvents to the
' MS Visual Basic line monitor

Option Strict On
Option Explicit On

Public Class DoEvents

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Pumps pending Windows messages, so queued event handlers may run re-entrantly here.
    ''' </summary>
    Sub DoEvents()
        Application.DoEvents()
    End Sub

End Class
