Option Explicit On
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Win32

Public Class AppSettings
    ''' <summary>
    ''' Holds every setting in memory, keyed by name. Control values are keyed by the control's Name
    ''' and combo item lists by Name &amp; ".Items". Read, ReadSpecific and the load mode fill this
    ''' table, and Save writes a converted copy of it.
    ''' </summary>
    Public localAppSettings As New Hashtable

    Public AppName As String
    Private CompanyName As String
    ''' <summary>
    ''' Registry root that Read, ReadSpecific and Save use together with the key path that
    ''' GetBaseKey also builds.
    ''' </summary>
    Public RegHive As RegistryHive

    ''' <summary>
    ''' Copies values between the controls of one collection and localAppSettings, in the direction
    ''' given by mode ("save" or "load"; any other string does nothing). Only direct members of
    ''' refControls whose Tag equals "save" are visited, so controls nested in panels or group boxes
    ''' need their own call with that container's Controls. Tagged controls other than ComboBox,
    ''' CheckBox, NumericUpDown and TextBox are skipped.
    ''' </summary>
    Public Sub SaveLoadFormSettings(ByRef refControls As Control.ControlCollection, Optional mode As String = "save", Optional savedropdowns As Boolean = False)

        For Each ctrl As Control In refControls

            If ctrl.Tag = "save" Then
                Select Case mode
                    Case "save"
                        If TypeOf ctrl Is ComboBox Then
                            Dim myctrl As ComboBox = CType(ctrl, ComboBox)
                            'Add current selection text to item list
                            If savedropdowns = True Then
                                ' Only editable combos keep a typed-in history; DropDownList
                                ' combos store just their text.
                                If myctrl.DropDownStyle = ComboBoxStyle.DropDown Then
                                    If myctrl.Text <> "" And myctrl.Items.IndexOf(myctrl.Text) = -1 Then
                                        myctrl.Items.Add(myctrl.Text)
                                    End If
                                    If myctrl.Items.Count > 0 Then
                                        'Convert the Items list to an array of strings
                                        Dim itemarray(0) As String
                                        For Each itm As String In myctrl.Items
                                            itemarray(itemarray.Length - 1) = itm
                                            ReDim Preserve itemarray(itemarray.Length)
                                        Next
                                        ' The array is kept one slot ahead and trimmed at the end.
                                        ' With three items it grows to length 4 with the last slot
                                        ' empty, and this ReDim cuts it back to indices 0 to 2.
                                        ReDim Preserve itemarray(itemarray.Length - 2)

                                        ' A string array has TypeCode.Object, so Save stores it as
                                        ' serialized bytes and Read turns it back into an array.
                                        Me.localAppSettings(myctrl.Name & ".Items") = itemarray
                                    Else
                                        ' With no items, the old list is dropped so that a later
                                        ' load adds nothing.
                                        Me.localAppSettings.Remove(myctrl.Name & ".Items")
                                    End If

                                End If
                            End If

                            Me.localAppSettings(myctrl.Name) = myctrl.Text
                        ElseIf TypeOf ctrl Is CheckBox Then
                            Dim myctrl As CheckBox = CType(ctrl, CheckBox)
                            Me.localAppSettings(myctrl.Name) = myctrl.Checked
                        ElseIf TypeOf ctrl Is NumericUpDown Then
                            Dim myctrl As NumericUpDown = CType(ctrl, NumericUpDown)
                            Me.localAppSettings(myctrl.Name) = myctrl.Value
                        ElseIf TypeOf ctrl Is TextBox Then
                            Dim myctrl As TextBox = CType(ctrl, TextBox)
                            Me.localAppSettings(myctrl.Name) = myctrl.Text
                        End If
                        ' Save runs inside the loop, so the whole table is written once for each
                        ' tagged control.
                        Me.Save()
                    Case "load"
                        If TypeOf ctrl Is ComboBox Then
                            Dim myctrl As ComboBox = CType(ctrl, ComboBox)
                            myctrl.Text = CType(Me.localAppSettings(myctrl.Name), String)
                            If savedropdowns = True AndAlso (myctrl.DropDownStyle = ComboBoxStyle.DropDown And Me.localAppSettings.ContainsKey(myctrl.Name & ".Items")) Then
                                ' AddRange appends without clearing, so loading twice into the
                                ' same combo repeats the saved items.
                                myctrl.Items.AddRange(CType(Me.localAppSettings(myctrl.Name & ".Items"), Object()))
                            End If
                        ElseIf TypeOf ctrl Is CheckBox Then
                            Dim myctrl As CheckBox = CType(ctrl, CheckBox)
                            ' A missing key yields Nothing, which VB converts to False here and to
                            ' 0 for the NumericUpDown branch.
                            myctrl.Checked = CType(Me.localAppSettings(myctrl.Name), Boolean)
                        ElseIf TypeOf ctrl Is NumericUpDown Then
                            Dim myctrl As NumericUpDown = CType(ctrl, NumericUpDown)
                            myctrl.Value = CType(Me.localAppSettings(myctrl.Name), Decimal)
                        ElseIf TypeOf ctrl Is TextBox Then
                            Dim myctrl As TextBox = CType(ctrl, TextBox)
                            myctrl.Text = CType(Me.localAppSettings(myctrl.Name), String)
                        End If
                End Select
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds the same path that Read, ReadSpecific and Save use: company X and AppName Y give
    ''' "Software\X\Y".
    ''' </summary>
    Public Function GetBaseKey() As String

        Return "Software\" & Me.CompanyName & "\" & AppName

    End Function


    ''' <summary>
    ''' Default property, so settings(key) returns the stored value, or DefaultValue when the key is
    ''' absent. With SetDefault True the default is also stored in memory so later lookups find it,
    ''' but nothing reaches the registry until Save.
    ''' </summary>
    Default Public ReadOnly Property t(ByVal Setting As Object, Optional ByVal DefaultValue As Object = Nothing, Optional ByVal SetDefault As Boolean = False, Optional ByVal SaveNow As Boolean = False) As Object

        Get
            If Me.HasSetting(Setting) Then
                Return Me.localAppSettings(Setting)
            Else
                If SetDefault Then Me.localAppSettings(Setting) = DefaultValue
                Return DefaultValue
            End If
        End Get

    End Property

    Public ReadOnly Property HasSetting(ByVal Setting As Object) As Boolean

        Get
            Return Me.localAppSettings.ContainsKey(Setting)

        End Get

    End Property


    ''' <summary>
    ''' Reads the application's key into a scratch table and copies over only the selected names.
    ''' With Exclusion False that is the names in SettingsToRead; with Exclusion True it is every
    ''' name except those. Other entries already in localAppSettings stay untouched.
    ''' </summary>
    Public Sub ReadSpecific(SettingsToRead As List(Of String), Optional ByVal Exclusion As Boolean = False)

        Dim k As Object
        Dim formatter As BinaryFormatter = New BinaryFormatter()
        Dim localSettings As New Hashtable

        Common.RegKeyToHashTable(localSettings, Me.RegHive, "Software\" & Me.CompanyName & "\" & Me.AppName, Common.RegKeyToHashTableMode.RegRead)

        For Each k In localSettings.Keys
            If (Exclusion = False AndAlso SettingsToRead.Contains(CType(k, String))) OrElse (Exclusion = True AndAlso Not SettingsToRead.Contains(CType(k, String))) Then
                ' A byte array is taken as BinaryFormatter output from Save and deserialized back
                ' into the original object; every other value is copied as read.
                If localSettings.Item(k).GetType.ToString = "System.Byte[]" Then
                    Dim m As System.IO.MemoryStream = New System.IO.MemoryStream
                    m.Write(CType(localSettings.Item(k), Byte()), 0, localSettings.Item(k).length)
                    m.Position = 0
                    Me.localAppSettings(k) = formatter.Deserialize(m)
                Else
                    Me.localAppSettings(k) = localSettings.Item(k)
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Loads the key into localAppSettings itself, then replaces each byte-array entry with its
    ''' deserialized object.
    ''' </summary>
    Public Sub Read()

        Dim k As Object
        Dim formatter As BinaryFormatter = New BinaryFormatter()

        Common.RegKeyToHashTable(Me.localAppSettings, Me.RegHive, "Software\" & Me.CompanyName & "\" & Me.AppName, Common.RegKeyToHashTableMode.RegRead)

        ' The loop runs over a copy because assigning into a Hashtable while enumerating its keys
        ' throws InvalidOperationException.
        Dim tempht As Hashtable = CType(Me.localAppSettings.Clone, Hashtable)

        For Each k In tempht.Keys
            If tempht.Item(k).GetType.ToString = "System.Byte[]" Then
                Dim m As System.IO.MemoryStream = New System.IO.MemoryStream
                m.Write(CType(tempht.Item(k), Byte()), 0, tempht.Item(k).length)
                m.Position = 0
                Me.localAppSettings(k) = formatter.Deserialize(m)
            End If

        Next

    End Sub

    Public Sub Save()

        Dim k As Object
        Dim formatter As BinaryFormatter = New BinaryFormatter()

        ' The copy is what gets written, so the in-memory values keep their types, and writing
        ' into it during the enumeration of localAppSettings is allowed.
        Dim savesettings As Hashtable = CType(Me.localAppSettings.Clone(), Hashtable)

        For Each k In Me.localAppSettings.Keys
            ' Strings, Booleans, Decimals and other primitives keep their own TypeCode and pass
            ' through unchanged, and a Nothing value gives TypeCode.Empty and is also left as is.
            ' Any other type, arrays included, reports TypeCode.Object and is replaced by its
            ' binary-serialized bytes.
            Select Case Type.GetTypeCode(Me.localAppSettings(k)?.GetType)
                Case TypeCode.Object
                    Dim ms As MemoryStream = New MemoryStream
                    formatter.Serialize(ms, Me.localAppSettings(k))
                    savesettings(k) = ms.ToArray
            End Select
        Next

        Common.RegKeyToHashTable(savesettings, Me.RegHive, "Software\" & Me.CompanyName & "\" & Me.AppName, Common.RegKeyToHashTableMode.RegSave)

    End Sub


    ''' <summary>
    ''' The hive defaults to LocalMachine. An empty AppName makes the key path end in a backslash.
    ''' </summary>
    Public Sub New(Optional ByVal valAppName As String = "", Optional ByVal valCompanyName As String = "Galdero Technologies", Optional ByVal valRegHive As RegistryHive = RegistryHive.LocalMachine)

        Me.AppName = valAppName
        Me.CompanyName = valCompanyName
        Me.RegHive = valRegHive

    End Sub

End Class
