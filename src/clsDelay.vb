Option Explicit On

Namespace LibLorbeto
Public Class clsDelay

  ' Global Class - does a slowdown and allows events
  ' Simply add cDelay.Delay (seconds) to add a delay in seconds.
  Public Event DoEventNow()
  Dim LastTime As Single

  ''' <summary>
  ''' Causes a delay for n seconds
  ''' </summary>
  ''' <param name="sSeconds">Delay in seconds</param>
  ''' <remarks></remarks>
  Public Sub Delay(ByVal sSeconds As Single)
    Dim Loopx As Integer

    Try

      ' The wait runs in whole 100 ms slices, rounded up: 0.25 s gives 300 ms, and zero or less
      ' gives none. Any exception, handlers' included, just ends the wait.
      For Loopx = 1 To (sSeconds * 1000) Step 100 ' 1/10 second at least
        System.Threading.Thread.Sleep(100)
        RaiseEvent DoEventNow()
      Next Loopx

    Catch
    End Try
  End Sub
  ''' <summary>
  ''' Causes a delay for ms (milliseconds) - generally 1000 ms = 1 second
  ''' </summary>
  ''' <param name="ms">delay in milliseconds</param>
  ''' <remarks></remarks>
  Public Sub Sleep(ByVal ms As Integer)
    ' Waits over a second go through Delay so handlers fire every 100 ms; shorter waits block
    ' without raising the event.
    If ms > 1000 Then
      Delay(ms / 1000)
      Exit Sub
    End If

    If ms > 0 Then System.Threading.Thread.Sleep(ms)
  End Sub


  Public Sub DoEventsForced()
    RaiseEvent DoEventNow()
  End Sub

  Public Sub DoEvents()
    RaiseEvent DoEventNow()
  End Sub


  ''' <summary>
  ''' allows events to be fired during processing
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub RegularDoEvents()
    Dim CurrentTime As Double

    CurrentTime = Date.Now.TimeOfDay.TotalMilliseconds
    ' A time well before the last raise (LastTime - 300, held as a Single) means the clock passed
    ' midnight, which also raises it.
    If CurrentTime > LastTime Or CurrentTime < LastTime - 600 Then
      ' This raises the event at most once per 300 ms.
      RaiseEvent DoEventNow() : LastTime = CurrentTime + 300
    End If
  End Sub
End Class
End Namespace
