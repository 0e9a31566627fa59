' Tracks keyboard state so the game loop can poll it. The wrapped form's KeyDown and KeyUp events
' set and clear per-key flags, and KeyPress stores the last typed character for InKey. A second
' lock array makes a held key register only once: after a consumer clears its flag, auto-repeat
' KeyDown events cannot set the flag again until a KeyUp releases the lock.
Option Strict On
Option Explicit On 

Imports System.Windows.Forms

'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
'
' Package of class for Spacewar game
'
' clsKeyboard - keyboard management
'
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''' <summary>
''' Key codes are Keys values used as indexes into 256-entry arrays, 0 to 255.
''' </summary>
Public Class clsKeyboard
  Public Const KEYLEFT As Integer = Keys.Left
  Public Const KEYRIGHT As Integer = Keys.Right
  Public Const KEYUP As Integer = Keys.Up
  Public Const KEYDOWN As Integer = Keys.Down
  Public Const ESCAPE As Integer = Keys.Escape
  Public Const ENTER As Integer = Keys.Enter
  Public Const SPACE As Integer = Keys.Space
  Public Const F1 As Integer = Keys.F1

  Public Sub New(ByVal frm As Form)
    Me.frmKeyboard = frm
  End Sub

  Private WithEvents frmKeyboard As Form
  Private keyCodeArray(255), keyCodeLock(255) As Boolean
  Private keyAscii As Char

  Private Sub frmKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles frmKeyboard.KeyPress
    keyAscii = e.KeyChar
  End Sub

  ''' <summary>
  ''' Clears all flags, all locks and the pending character.
  ''' </summary>
  Public Sub Reset()
    keyCodeArray = New Boolean(255) {}
    keyCodeLock = New Boolean(255) {}
    keyAscii = Nothing
  End Sub

  ''' <summary>
  ''' Clears only the pressed flag and leaves the lock in place, so a held key stays unreported
  ''' until it is released and pressed again.
  ''' </summary>
  Public Sub Reset(ByVal code As Integer)
    keyCodeArray(code) = False
  End Sub

  Private Sub frmKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles frmKeyboard.KeyDown
    ' avoid too many press syntesis at keyrepeat after keydown intial press
    If Not keyCodeLock(e.KeyCode) Then
      keyCodeArray(e.KeyCode) = True
      keyCodeLock(e.KeyCode) = True
    End If
  End Sub

  Private Sub frmKeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles frmKeyboard.KeyUp
    keyCodeArray(e.KeyCode) = False
    keyCodeLock(e.KeyCode) = False
  End Sub

  ''' <summary>
  ''' Returns the last typed character and clears it, so each character is read once. When nothing
  ''' was typed, the result is Nothing, which is character code 0.
  ''' </summary>
  Public Function InKey() As Char
    Dim ch As Char

    ch = keyAscii
    keyAscii = Nothing
    Return ch
  End Function

  Public Function IsPressed(ByVal scancode As Integer) As Boolean
    Return keyCodeArray(scancode)
  End Function

End Class
