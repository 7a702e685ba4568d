' The program's jobs, through frmMain and CCReader as the program joins them, on the
' Microsoft.PointOfService stand-in. They share the card reader, standard input and output and the
' registry, so they run one at a time. Paths that end in a MessageBox are taken through CCReader.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class JobTests
  Implements IDisposable

  ''' <summary>
  ''' Card1 parses to account 4111111111111111, surname SMITH, suffix JR, first JOHN, middle A,
  ''' title MR, expiry 2512 and service code 201.
  ''' </summary>
  Private Const Card1 As String = "%B4111111111111111^SMITH JR/JOHN A.MR^2512201000?"
  Private Const Card2 As String = "%B5500000000000004^DOE/JANE^2701101?"
  ''' <summary>
  ''' The ^ after 2612 stands where the service code would be, so ServiceCode comes back empty.
  ''' </summary>
  Private Const NoServiceCode As String = "%B6011000000000004^ROE/RICHARD^2612^?"
  Private ReadOnly coOut As New StringWriter

  Public Sub New()
    Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\POSfor.NET\Setup").SetValue("InstallPath", "/tests")
    Console.SetOut(coOut)
    ' With empty input, a swipe-reading thread's first ReadLine returns Nothing and the thread
    ' ends.
    Console.SetIn(New StringReader(""))
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("Software\POSfor.NET", False)
  End Sub

  Private Shared Function WaitFor(ByVal done As Func(Of Boolean)) As Boolean
    Dim deadline As Date = Date.Now.AddSeconds(10)
    Do Until done() OrElse Date.Now > deadline
      ' DoEvents lets this thread run the DataEvent the reader posts to the window's context;
      ' without it the condition could never turn true.
      Application.DoEvents()
      Threading.Thread.Sleep(10)
    Loop
    Return done()
  End Function

  <Fact>
  Public Sub StartShowsScanCardAndWaits()
    Using form As New frmMain
      form.Show()
      CType(form.Controls("btnStart"), Button).PerformClick()
      ' Claims live in a table shared by all instances, so the reader is released here or later
      ' tests could not claim it.
      form.coCCReader.coMsr.Release()
      Assert.Equal("Scan Card: " + Environment.NewLine, coOut.ToString())
    End Using
  End Sub

  <Fact>
  Public Sub StartWithoutInstallPathFindsNoDevice()
    Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("Software\POSfor.NET", False)
    Assert.False(New CCReader().IsDevicePresent())
  End Sub

  <Fact>
  Public Sub StartAgainRestartsTheWaitWhileAnotherReaderFails()
    Dim first As New CCReader, second As New CCReader
    Dim started As Boolean = first.IsDevicePresent() AndAlso first.StartSwipe()
    Dim other As Boolean = second.IsDevicePresent() AndAlso second.StartSwipe()
    ' Claim by the instance that already holds the reader doesn't throw, so the first reader
    ' starts again after the second fails.
    Dim again As Boolean = first.StartSwipe()
    first.coMsr.Release()
    Assert.True(started)
    Assert.False(other)
    Assert.True(again)
  End Sub

  <Fact>
  Public Sub EachSwipeIsAppendedAndTheNextCardAwaited()
    ' The line that is not a card is skipped, so three swipes give four Scan Card prompts and
    ' three Thank You lines.
    Console.SetIn(New StringReader(Card1 + vbLf + "not a card" + vbLf + NoServiceCode + vbLf + Card2 + vbLf))
    Using form As New frmMain
      form.Show()
      CType(form.Controls("btnStart"), Button).PerformClick()
      Dim box As Control = form.Controls("txtOut")
      Dim scanned As Boolean = WaitFor(Function() box.Text.Contains("DOE"))
      form.coCCReader.coMsr.Release()
      Assert.True(scanned)
      Assert.Equal("Account:   4111111111111111" + vbCrLf + "Exp Date:  2512" + vbCrLf + _
                   "Name:      MR JOHN A SMITH JR" + vbCrLf + "Serv.Code: 201" + vbCrLf + _
                   "Account:   6011000000000004" + vbCrLf + "Exp Date:  2612" + vbCrLf + _
                   "Name:       RICHARD  ROE " + vbCrLf + "Serv.Code: 0" + vbCrLf + _
                   "Account:   5500000000000004" + vbCrLf + "Exp Date:  2701" + vbCrLf + _
                   "Name:       JANE  DOE " + vbCrLf + "Serv.Code: 101" + vbCrLf, box.Text)
      Assert.Equal(String.Join(Environment.NewLine, "Scan Card: ", "Thank You", "Scan Card: ", "Thank You", "Scan Card: ", "Thank You", "Scan Card: ", ""), coOut.ToString())
    End Using
  End Sub

  <Fact>
  Public Sub CloseClosesTheWindow()
    Dim form As New frmMain
    form.Show()
    CType(form.Controls("btnClose"), Button).PerformClick()
    Assert.True(form.IsDisposed)
  End Sub

End Class
