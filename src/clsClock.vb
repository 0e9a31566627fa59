' Wraps a Windows Forms timer to pace the game loop. The constructor stops the timer and sets a 50
' ms default, the Tick handler only raises a flag, and AwaitTick waits for that flag by repeatedly
' pumping messages.
Option Strict On
Option Explicit On 
Imports System.Threading

'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
'
' Package of class for Spacewar game
'
' clsClock - timer management of game
'
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

Public Class clsClock
  Public Sub New(ByVal tmr As System.Windows.Forms.Timer)
    tmrClock = tmr
    tmrClock.Stop()
    tmrClock.Interval = 50
  End Sub

  Public Sub SetTimer(ByVal msec As Integer)
    tmrClock.Interval = msec
  End Sub

  Public Sub Start()
    tmrClock.Start()
  End Sub
  Public Sub [Stop]()
    tmrClock.Stop()
  End Sub


  ' internal use
  Private WithEvents tmrClock As System.Windows.Forms.Timer
  Private clockTick As Boolean

  Private Sub tmrTick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrClock.Tick
    clockTick = True
  End Sub

  Public Sub AwaitInstant()
    ' Pumping messages lets the Tick and key handlers run on this thread, and the 10 ms sleep
    ' keeps the wait from spinning the CPU.
    Application.DoEvents()
    Thread.Sleep(10)
  End Sub

  Public Sub AwaitTick()
    ' The flag is cleared first so that only a tick after this call ends the wait. The Enabled
    ' check lets Stop end the loop, which would otherwise never finish because a stopped timer
    ' never ticks.
    clockTick = False
    Do
      AwaitInstant()
    Loop Until clockTick Or Not tmrClock.Enabled
  End Sub
End Class
