''' <summary>
''' UI for selecting the current profile and editing of profiles
''' </summary>
''' <remarks></remarks>
Public Class MyConfigDialog

    Private _dialogState As enumDialogState
    ''' <summary>
    ''' Set by every save, removal or change of the current profile, and read when the form closes.
    ''' </summary>
    Private _profileChanged As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Edit the configuration
    ''' </summary>
    ''' <returns>
    ''' False, no change to the configuration
    ''' True, the configuration was changed
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function EditConfig(ByVal ownerForm As IWin32Window) As Boolean
        Dim myConfigDialog As New MyConfigDialog()
        Dim ret As DialogResult = myConfigDialog.ShowDialog(ownerForm)

        ' Any other result falls off the end and returns False, the default value for Boolean.
        If ret = DialogResult.OK Then
            Return True
        End If
    End Function

    Private Sub MyConfigDialog_FormClosed(ByVal sender As Object, _
                                          ByVal e As System.Windows.Forms.FormClosedEventArgs) _
                                          Handles MyBase.FormClosed
        ' Reports OK when any profile was saved or removed or the current profile changed, however
        ' the window was closed.
        If _profileChanged Then
            DialogResult = System.Windows.Forms.DialogResult.OK
        Else
            DialogResult = System.Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    Private Sub MyConfigDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _dialogState = enumDialogState.Normal

        Dim selectedIndex As Integer = -1
        ' The current profile name
        Dim currentProfileName As String = MyConfig.RootSettingGetKeyAsString("CurrentProfileName")
        Dim myDict As Dictionary(Of String, Object)

        ' Get the profiles (as a list) and populate the listbox
        For Each myObject As Object In MyConfig.RootSettingGetKeyAsList("Profiles")
            myDict = DirectCast(myObject, Dictionary(Of String, Object))

            Dim profileName As String = MyConfig.UserDictGetKeyAsString(myDict, "Name")

            ' Populate the list
            lstProfili.Items.Add(profileName)

            ' Is this the current profile?
            If String.Equals(currentProfileName, profileName, StringComparison.OrdinalIgnoreCase) Then
                ' Save the current index
                selectedIndex = lstProfili.Items.Count - 1
            End If
        Next

        ' Not found? Use the first one (hopefully at zero)
        If selectedIndex = -1 Then
            ' Assumes "Profiles" holds at least one entry, since item 0 is read next.
            selectedIndex = 0
        End If

        ' Set the current profile indicator
        txtProfiloCorrente.Text = CType(lstProfili.Items(selectedIndex), String)

        ' Populate the editing fields and disable them
        grpImpostazioni.Enabled = False
        ' Assigning SelectedIndex raises SelectedIndexChanged, which fills the edit fields and
        ' sets the edit and remove buttons.
        lstProfili.SelectedIndex = selectedIndex
    End Sub

    Private Sub lstProfili_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstProfili.SelectedIndexChanged
        ' Update the editing fields
        If lstProfili.SelectedIndex = -1 Then
            ' -1 happens while the list is cleared for a refresh or after the last profile is
            ' removed.
            Return
        End If

        Dim myProfileName As String = CType(lstProfili.Items(lstProfili.SelectedIndex), String)

        Dim profile As Dictionary(Of String, Object) = _
            MyConfig.GetProfileByName(myProfileName)
        txtNome.Text = MyConfig.UserDictGetKeyAsString(profile, "Name")
        txtNumTanks.Text = CStr(MyConfig.UserDictGetKeyAsInteger(profile, "NumTanks"))
        txtLastLevel.Text = CStr(MyConfig.UserDictGetKeyAsInteger(profile, "LastLevel"))
        txtShipPerLevel.Text = CStr(MyConfig.UserDictGetKeyAsInteger(profile, "ShipPerLevel"))
        chkAstrohelpPresent.Checked = MyConfig.UserDictGetKeyAsBoolean(profile, "AstrohelpPresent")

        ' If the default profile, disable edit functions
        If String.Equals(myProfileName, "<default>", StringComparison.OrdinalIgnoreCase) Then
            cmdModifica.Enabled = False
            cmdRimuovi.Enabled = False
        Else
            cmdModifica.Enabled = True
            cmdRimuovi.Enabled = True
        End If
    End Sub

    Private Sub cmdNuovo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdNuovo.Click
        If _dialogState = enumDialogState.Normal Then
            ' Transition to Edit state
            lstProfili.Enabled = False
            cmdNuovo.Text = "OK"
            cmdModifica.Enabled = False
            cmdRimuovi.Enabled = False
            grpImpostazioni.Enabled = True
            ' Closing is blocked while editing, so unsaved fields cannot be dropped and the
            ' current profile cannot change mid-edit.
            cmdChiudi.Enabled = False
            _dialogState = enumDialogState.Editing
            ' Only the name is cleared. The other fields keep the selected profile's values as
            ' starting values, and the disabled list cannot overwrite them.
            txtNome.Text = ""
        Else
            ' Transition to Normal state
            If Not CheckAndSaveEditFields() Then
                ' Stays in editing state so the user can correct the field that got focus.
                Return
            End If
            lstProfili.Enabled = True
            cmdNuovo.Text = "Nuovo"
            cmdModifica.Enabled = True
            cmdRimuovi.Enabled = True
            grpImpostazioni.Enabled = False
            cmdChiudi.Enabled = True

            ' The new profile sits at SelectedIndex + 1, so the refresh selects it. That selection
            ' raises SelectedIndexChanged, which disables edit and remove again if it lands on
            ' "<default>".
            _dialogState = enumDialogState.Normal

            ' Add data to the list, keep selected the current item
            UpdateProfileList(lstProfili.SelectedIndex + 1)
        End If
    End Sub

    Private Sub cmdModifica_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdModifica.Click
        If _dialogState = enumDialogState.Normal Then
            ' Transition to Edit state
            lstProfili.Enabled = False
            cmdNuovo.Enabled = False
            cmdModifica.Text = "OK"
            cmdRimuovi.Enabled = False
            grpImpostazioni.Enabled = True
            cmdChiudi.Enabled = False
            _dialogState = enumDialogState.Editing
        Else
            ' Transition to Normal state
            If Not CheckAndSaveEditFields() Then
                Return
            End If
            lstProfili.Enabled = True
            cmdNuovo.Enabled = True
            cmdModifica.Text = "Modifica"
            cmdRimuovi.Enabled = True
            grpImpostazioni.Enabled = False
            cmdChiudi.Enabled = True

            _dialogState = enumDialogState.Normal

            ' Add data to the list, keep selected the current item
            UpdateProfileList(lstProfili.SelectedIndex)
        End If
    End Sub

    Private Sub cmdRimuovi_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRimuovi.Click
        ' Get the profiles (as a list)
        Dim myList As List(Of Object) = MyConfig.RootSettingGetKeyAsList("Profiles")

        ' Remove the selected item
        myList.RemoveAt(lstProfili.SelectedIndex)

        ' Save it
        MyConfig.Save()

        ' Update the list and select another item
        Dim indexToSelect As Integer = lstProfili.SelectedIndex
        ' Keeps the selection in range after removal: with 3 profiles and index 2 removed, 2
        ' remain and index 1 is selected. An empty list gives -1, which clears the selection.
        If indexToSelect >= myList.Count Then
            indexToSelect = myList.Count - 1
        End If
        UpdateProfileList(indexToSelect)

        ' There was a change
        _profileChanged = True
    End Sub

    Private Sub cmdChiudi_Click(ByVal sender As Object, _
                                ByVal e As System.EventArgs) Handles cmdChiudi.Click
        ' The current profile name
        Dim currentProfileName As String = MyConfig.RootSettingGetKeyAsString("CurrentProfileName").Trim()

        ' Is this the current profile?
        Dim myProfileName As String = CType(lstProfili.Items(lstProfili.SelectedIndex), String).Trim

        ' If different, save it
        If Not String.Equals(currentProfileName, myProfileName, StringComparison.OrdinalIgnoreCase) Then
            ' Only this button stores the selected profile as current. Closing the window any
            ' other way keeps the previous one.
            MyConfig.RootSettingSetKey("CurrentProfileName", myProfileName)
            MyConfig.Save()
            _profileChanged = True
        End If

        Close()
    End Sub

    ''' <summary>
    ''' Check and write the current field data
    ''' </summary>
    ''' <returns>
    ''' True, the check ok
    ''' False, some error
    ''' </returns>
    ''' <remarks></remarks>
    Private Function CheckAndSaveEditFields() As Boolean
        Dim positionToInsertAt As Integer
        ' Tells a new profile from an edit by whether cmdNuovo is enabled. New keeps cmdNuovo
        ' enabled as its "OK" button, while Modifica disables it, so changing which buttons stay
        ' enabled in either editing state changes this test.
        Dim bNewProfile As Boolean = False

        ' Editing a new profile?
        If cmdNuovo.Enabled Then
            bNewProfile = True
        End If

        ' Local variables for validation
        Dim numTanks As Integer
        Dim lastLevel As Integer
        Dim nShipPerLevel As Integer
        Dim bAstrohelpPresent As Boolean

        ' Verify name validity
        Dim sName As String = txtNome.Text.Trim()

        If sName.Length = 0 Then
            MessageBox.Show("Immettere un nome valido per il profilo.", Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtNome.Focus()
            Return False
        End If
        ' Matched case-insensitively, so no new or renamed profile can take the reserved name that
        ' locks editing.
        If String.Equals(sName, "<default>", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("Il nome del profilo deve essere diverso da quello di default.", Text, _
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtNome.Focus()
            Return False
        End If

        ' Verify name uniqueness
        For nListIndex As Integer = 0 To lstProfili.Items.Count - 1
            Dim curProfileName As String = CType(lstProfili.Items(nListIndex), String).Trim

            ' When editing, the profile's own entry is skipped, so keeping or only re-casing its
            ' own name passes.
            If Not bNewProfile Then
                ' if editing, skip current profile
                If nListIndex = lstProfili.SelectedIndex Then
                    Continue For
                End If
            End If

            If String.Equals(sName, curProfileName, StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show("Il nome del profilo deve essere diverso da quelli già esistenti.", Text, _
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtNome.Focus()

                Return False
            End If
        Next

        ' Verify number of tanks
        If Not Int32.TryParse(txtNumTanks.Text, numTanks) Then
            MessageBox.Show("Immettere un numero intero per il numero delle vite.", Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtNumTanks.Focus()
            Return False
        End If
        ' All three counts must be whole numbers from 1 to 100 inclusive.
        If numTanks < 1 OrElse numTanks > 100 Then
            MessageBox.Show("Immettere un numero tra 1 e 100 per il numero delle vite.", Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtNumTanks.Focus()
            Return False
        End If

        ' Verify last level
        If Not Int32.TryParse(txtLastLevel.Text, lastLevel) Then
            MessageBox.Show("Immettere un numero intero per il numero dei livelli.", Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtLastLevel.Focus()
            Return False
        End If
        If lastLevel < 1 OrElse lastLevel > 100 Then
            MessageBox.Show("Immettere un numero tra 1 e 100 per il numero dei livelli.", Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtLastLevel.Focus()
            Return False
        End If

        ' Verify number of ships per level
        If Not Int32.TryParse(txtShipPerLevel.Text, nShipPerLevel) Then
            MessageBox.Show("Immettere un numero intero per il numero di navi per schema.", Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtShipPerLevel.Focus()
            Return False
        End If
        If nShipPerLevel < 1 OrElse nShipPerLevel > 100 Then
            MessageBox.Show("Immettere un numero tra 1 e 100 per il numero di navi per schema.", Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtShipPerLevel.Focus()
            Return False
        End If

        bAstrohelpPresent = chkAstrohelpPresent.Checked

        ' Update the dictionary
        If bNewProfile Then
            ' insert the new profile
            Dim profileDict As New Dictionary(Of String, Object)
            profileDict.Add("Name", sName)
            profileDict.Add("NumTanks", numTanks)
            profileDict.Add("LastLevel", lastLevel)
            profileDict.Add("ShipPerLevel", nShipPerLevel)
            profileDict.Add("AstrohelpPresent", bAstrohelpPresent)
            ' Each list box index equals the index in "Profiles", because both are filled in the
            ' same order. The new profile goes right after the selected one: with item 1 selected,
            ' it is inserted at 2.
            positionToInsertAt = lstProfili.SelectedIndex + 1

            MyConfig.RootSettingGetKeyAsList("Profiles").Insert(positionToInsertAt, profileDict)
        Else
            ' update the existing dictionary
            positionToInsertAt = lstProfili.SelectedIndex

            ' SelectedItem still holds the name from before this edit, so the lookup uses the old
            ' name and the list refresh afterwards shows the new one.
            Dim profileDict As Dictionary(Of String, Object) = _
                MyConfig.GetProfileByName(CType(lstProfili.SelectedItem, String))
            ' A renamed current profile stays current under its new name.
            If String.Equals(MyConfig.GetCurrentProfileName, CType(lstProfili.SelectedItem, String), StringComparison.OrdinalIgnoreCase) Then MyConfig.RootSettingSetKey("CurrentProfileName", sName)

            profileDict("Name") = sName
            profileDict("NumTanks") = numTanks
            profileDict("LastLevel") = lastLevel
            profileDict("ShipPerLevel") = nShipPerLevel
            profileDict("AstrohelpPresent") = bAstrohelpPresent
        End If

        ' Save it
        MyConfig.Save()

        ' There was a change
        _profileChanged = True

        Return True
    End Function

    ''' <summary>
    ''' Update the profile list and select a specific index
    ''' </summary>
    ''' <param name="indexToselect"></param>
    ''' <remarks></remarks>
    Private Sub UpdateProfileList(ByVal indexToselect As Integer)
        Dim myDict As Dictionary(Of String, Object)

        ' Get the profiles (as a list) and (re)populate the listbox
        Dim myList As List(Of Object) = MyConfig.RootSettingGetKeyAsList("Profiles")
        ' Clearing resets SelectedIndex to -1 and raises SelectedIndexChanged, which returns early
        ' on -1.
        lstProfili.Items.Clear()

        For Each myObject As Object In myList
            myDict = DirectCast(myObject, Dictionary(Of String, Object))

            Dim profileName As String = MyConfig.UserDictGetKeyAsString(myDict, "Name")

            ' (Re)populate the list
            lstProfili.Items.Add(profileName)
        Next

        ' Accepts -1 through Items.Count - 1. Any other index is rejected by the list box.
        lstProfili.SelectedIndex = indexToselect
    End Sub

    ''' <summary>
    ''' Editing means a new or changed profile is open in the fields and the list is locked.
    ''' </summary>
    Private Enum enumDialogState As Integer
        Normal = 0
        Editing
    End Enum
End Class
