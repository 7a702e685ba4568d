' Drives the card reader. The start button checks for the devices and begins a swipe. Each
' CreditCardScanned event appends the card fields to the output box, replaces the reader with a
' fresh instance and starts the next swipe.
Option Strict On
Option Explicit On 

Imports System
Imports Microsoft.PointOfService

Partial Public Class frmMain
  Inherits System.Windows.Forms.Form

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call

  End Sub

  Public WithEvents coCCReader As New CCReader

  Public Function CheckForCC() As Boolean

    ' The presence check comes first because it sets the explorer and device data that StartSwipe
    ' uses.
    If coCCReader.IsDevicePresent() Then
      If coCCReader.StartSwipe Then
      Else
        System.Windows.Forms.MessageBox.Show("Problem with Line Display")
      End If
    Else
      System.Windows.Forms.MessageBox.Show("Device NOT Present")
    End If

  End Function

  Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click

    CheckForCC()

  End Sub

  Public Sub CCScanned(ByVal cbValue As Boolean) Handles coCCReader.CreditCardScanned
    txtOut.Text += "Account:   " + coCCReader.Account + vbCrLf
    txtOut.Text += "Exp Date:  " + coCCReader.ExpirationDate + vbCrLf
    txtOut.Text += "Name:      " + coCCReader.Title + " " + coCCReader.FirstName + " " + coCCReader.MiddleInitial + " " + coCCReader.LastName + " " + coCCReader.Suffix + vbCrLf
    txtOut.Text += "Serv.Code: " + CStr(coCCReader.ServiceCode) + vbCrLf

    ' Assigning to the WithEvents field moves the handler to the new reader, so the swipe loop
    ' continues with fresh state.
    coCCReader = Nothing
    coCCReader = New CCReader

    CheckForCC()

  End Sub

  Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
    coCCReader = Nothing
    Me.Close()
  End Sub

End Class
