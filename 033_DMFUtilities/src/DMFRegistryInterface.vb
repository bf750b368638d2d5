' Reads and writes the add-in's per-user settings in the current-user registry hive, plus a
' machine-wide uninstall key and per-version application keys read by full path. Most getters go
' through GetRegistryKeyValue, which turns a missing key, a missing value or an error into an
' empty string, so each caller maps empty to its own default. The policy-check readers look under
' Software\Policies first and fall back to the plain Software branch. Writers open the target key
' for writing or create it, set the value, and turn failures into trace messages. Paired getters
' and setters share value names and text formats, so the format written on save must be the one
' parsed on load.
Imports System.Globalization
Imports System.Windows
Imports Microsoft.Win32

Public Class DMFRegistryInterface

    ''' <summary>
    ''' Returned by GetPreviewPanelSize when the stored text is blank or is not an integer, so that
    ''' case is not raised to the minimum.
    ''' </summary>
    Private Const PreviewPanelSizeFallbackPercentage As Integer = 20
    ''' <summary>
    ''' Lower bound on read and on save (SavePreviewPanelSize).
    ''' </summary>
    Private Const PreviewPanelSizeMinPercentage As Integer = 5

    ''' <summary>
    ''' Full path under HKCU where the Preferences getters and setters, the column width, tree view
    ''' width and preview size settings, and the FavoriteUpdates marker keys are kept.
    ''' </summary>
    Private Shared ReadOnly PreferencesRegKey As String =
        $"{RegistryLocations.softwareRoot}\Preferences"

    ''' <summary>
    ''' Child of PreferencesRegKey; LoadWindowSize and SaveWindowSize keep one "height;width" value
    ''' per window type here.
    ''' </summary>
    Private Shared ReadOnly WindowSettingsRegKey As String =
        $"{PreferencesRegKey}\WindowSettings"

    ''' <summary>
    ''' Carries no "Software\" prefix because it is passed to the policy-check readers, which add
    ''' "Software\Policies\" or "Software\" in front of it themselves.
    ''' </summary>
    Private Shared ReadOnly UserOptionsRegKey As String =
        $"{RegistryLocations.rootBranch}\UserOptions"

    ''' <summary>
    ''' Renames a registry key to a new key name
    ''' </summary>
    ''' <param name="sourceKey">Original name of registry key</param>
    ''' <param name="destinationKey">Destination name of registry key</param>
    ''' <remarks>If the source key doesn't exist, do nothing.
    '''          If a destination key exists, populate it with any values not already present in the tree </remarks>
    Public Shared Sub RenameRegistryKey(ByVal sourceKey As String, ByVal destinationKey As String)
        ' Any failure, including a denied open or delete, is traced and swallowed, so a caller
        ' cannot tell whether the rename happened.
        Try
            'Build path to old/new keys
            Dim oldKey As String = $"{RegistryLocations.softwareRoot}\{sourceKey}"
            ' Both names are relative to softwareRoot, so "A" to "B" moves softwareRoot\A to
            ' softwareRoot\B.
            Dim newKey As String = $"{RegistryLocations.softwareRoot}\{destinationKey}"

            'Open old key.
            'If it doesn't exist, nothing more to do.
            'If it does, move the key.
            Using dmfOldKey As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(oldKey, True)
                ' The old key is opened writable and stays open while its tree is copied and then
                ' deleted below.
                If dmfOldKey Is Nothing Then Exit Sub

                'If the new key exists - fall through to populateDMFTree
                Dim dmfNewKey As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(newKey, True)
                ' The Finally disposes the destination handle whether it was opened or created,
                ' and also when copying or deleting throws.
                Try
                    'Key didn't exist.  Create it.
                    If dmfNewKey Is Nothing Then dmfNewKey = Global.Microsoft.Win32.Registry.CurrentUser.CreateSubKey(newKey)

                    'Populate possibly existing, possibly new key
                    PopulateDMFTree(dmfOldKey, dmfNewKey)

                    'Once populated, delete the old key and close the new
                    Global.Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(oldKey)
                Finally
                    If dmfNewKey IsNot Nothing Then dmfNewKey.Dispose()
                End Try
            End Using
        Catch ex As Exception
            ' ReSharper disable once LocalizableElement
            Trace.WriteError($"Error renaming {sourceKey} to {destinationKey} {ex}")
        End Try
    End Sub

    ''' <summary>
    ''' Values already in the destination are never overwritten, and each copied value keeps its
    ''' original RegistryValueKind, so a DWORD stays a DWORD. A subkey that already exists in the
    ''' destination is descended into as well, so values missing from it are copied too.
    ''' </summary>
    Private Shared Sub PopulateDMFTree(ByVal sourceKey As RegistryKey, ByVal destinationKey As RegistryKey)
        '1) Copy all values into new DMF section
        For Each sKeyValueName As String In sourceKey.GetValueNames()
            'Check if key already exists, do not overwrite
            If destinationKey.GetValue(sKeyValueName) Is Nothing Then
                ' DoNotExpandEnvironmentNames keeps an expandable string in its raw %NAME% form,
                ' so the destination gets the same unexpanded text rather than this machine's
                ' expansion.
                Dim vValueVariant As Object = sourceKey.GetValue(sKeyValueName, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
                ' Read separately because GetValue returns only the data; without the kind,
                ' SetValue would infer one from the object's type.
                Dim regKeyValueKind As RegistryValueKind = sourceKey.GetValueKind(sKeyValueName)
                ' Reached only when the destination lacks the name, so an existing value of any
                ' kind, even an empty string, is left as it is.
                destinationKey.SetValue(sKeyValueName, vValueVariant, regKeyValueKind)
            End If
        Next

        '2) Iterate through sub key tree and process each subkey
        For Each sSubKey As String In sourceKey.GetSubKeyNames
            ' Despite its name, this variable holds the destination's child key; the matching
            ' source child is opened below as sOldSubKey.
            Dim sSourceSubKey As RegistryKey = destinationKey.OpenSubKey(sSubKey, True)
            ' The recursion goes as deep as the source tree, and every opened or created handle is
            ' released on the way back out, including when a deeper level throws.
            Try
                ' A subkey the destination lacks is created; one it already has is filled in the
                ' same way, so no value of the source branch is lost.
                If sSourceSubKey Is Nothing Then
                    ' Opened read-only because the source branch is only read here;
                    ' RenameRegistryKey deletes it as a whole afterwards.
                    Using sOldSubKey As RegistryKey = sourceKey.OpenSubKey(sSubKey)
                        ' CreateSubKey returns a writable handle, which the Finally below disposes
                        ' after the child tree is filled.
                        sSourceSubKey = destinationKey.CreateSubKey(sSubKey)
                        PopulateDMFTree(sOldSubKey, sSourceSubKey)
                    End Using
                Else
                    Using sOldSubKey As RegistryKey = sourceKey.OpenSubKey(sSubKey)
                        PopulateDMFTree(sOldSubKey, sSourceSubKey)
                    End Using
                End If
            Finally
                ' Disposes the destination child on both branches, so no handle is left open while
                ' the loop goes on to the next sibling.
                If sSourceSubKey IsNot Nothing Then sSourceSubKey.Dispose()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' True only when the Integration key exists and its UseShellForWord value converts to a
    ''' nonzero integer; a missing key or value gives False.
    ''' </summary>
    Public Shared Function OpenWordWithShell() As Boolean

        ' Path relative to HKCU, built from softwareRoot like the other Integration reads in
        ' ShellTimeOut.
        Dim strIntegrationKey As String = RegistryLocations.softwareRoot & "\Integration"

        Dim mainSubKey As RegistryKey
        'Get a subkey node for the branch
        mainSubKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strIntegrationKey, True)
        ' A missing Integration key is treated the same as a missing value.
        If mainSubKey Is Nothing Then
            ' Value not found
            OpenWordWithShell = False
        Else
            ' The UseShell value exists.
            Dim regValue As Object
            Try
                ' The handle is disposed before the value is examined, so the conversion below
                ' works on the detached object only.
                regValue = mainSubKey.GetValue("UseShellForWord")
            Finally
                mainSubKey.Dispose()
            End Try

            ' Need to fail elegantly if no value exists
            If regValue Is Nothing Then
                ' Value not found
                OpenWordWithShell = False
            Else
                ' A DWORD 1 or a string "1" gives True and 0 gives False; text that CInt cannot
                ' convert throws to the caller, as no handler is present.
                If CInt(regValue) = 0 Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Reports True when the named uninstall entry exists under HKLM; only its presence is tested
    ''' and no value in it is read.
    ''' </summary>
    Public Shared Function IsOffice2007CompatibilityInstalled() As Boolean
        ' A lookup that throws, for example when reading HKLM is denied, is reported as not
        ' installed.
        Try
            Using officeCompatibilityPack As RegistryKey = Global.Microsoft.Win32.Registry.LocalMachine.OpenSubKey(
                    "Software\Microsoft\Windows\CurrentVersion\Uninstall\{90120000-0020-0409-0000-0000000FF1CE}",
                    False)
                ' Returning inside the Using still disposes the handle; a Nothing handle is
                ' skipped by Using.
                If officeCompatibilityPack Is Nothing Then
                    Return False
                End If
            End Using
        Catch
            Return False
        End Try

        ' Reached only when the key was opened, which is the sole installed case.
        Return True
    End Function

    ''' <summary>
    ''' Returns the delay as a non-negative integer read through the policy check, with 0 when the
    ''' value is missing or not an integer.
    ''' </summary>
    Public Shared Function GetWordApplicationStartupDelay() As Integer
        ' Same path as UserOptionsRegKey, kept relative so the policy-check reader can add its
        ' Software prefixes.
        Dim sSubKey As String = $"{RegistryLocations.rootBranch}\UserOptions"
        Const sValueName As String = "WordApplicationStartupDelay"

        ' A policy value wins over the user value; both missing give an empty string.
        Dim value As String = GetRegistryKeySoftwareValueWithPolicyCheck(sSubKey, sValueName)

        Dim result As Integer
        ' Invariant culture with NumberStyles.Integer allows a sign and surrounding spaces but no
        ' decimal point, so "1.5" gives 0 while " -500 " parses.
        If Not Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
            Return 0
        End If

        ' Negative values are made positive, so "-500" yields 500; Math.Abs would throw on
        ' Integer.MinValue, and nothing here catches it.
        Return Math.Abs(result)
    End Function

    ''' <summary>
    ''' Reads LoggingLevel from a fixed UserOptions path rather than from the RegistryLocations
    ''' roots.
    ''' </summary>
    Public Shared Function GetUserOptionsTraceLevelValue() As String
        ' When the key is absent, regKey is Nothing and GetValue throws; that failure, like any
        ' other, is traced and reported as the text "Exception".
        Try
            Using regKey As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                    "Software\RallaVik\DMF\UserOptions", True)
                ' CStr of a missing value gives Nothing, so a present key without LoggingLevel
                ' returns Nothing rather than an empty string.
                Return CStr(regKey.GetValue("LoggingLevel"))
            End Using
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
            Return "Exception"
        End Try
    End Function

    ''' <summary>
    ''' Defaults to visible: only a stored value that converts to False hides the customization
    ''' named by name.
    ''' </summary>
    Public Shared Function GetOfficeCustomizationVisibility(ByVal name As String) As Boolean
        Try
            Dim sRegKey As String = $"{RegistryLocations.softwareRoot}\UserOptions"
            ' Opened read-only; a missing UserOptions key leaves everything visible.
            Using mainSubKey As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sRegKey, False)
                If mainSubKey Is Nothing Then
                    Return True
                Else
                    Dim value As Object = mainSubKey.GetValue(name)
                    If value Is Nothing Then
                        Return True
                    Else
                        ' A DWORD 0 gives False and any other number True; the strings "True" and
                        ' "False" parse, but a string such as "0" throws FormatException, which
                        ' lands in the catch and so shows the item.
                        Return Convert.ToBoolean(value)
                    End If
                End If
            End Using
        Catch ex As Exception
            ' After the warning, control falls through to the final Return True.
            Trace.WriteWarning(ex.ToString())
        End Try

        'If we get to this point default to true so that command/menu/etc is displayed
        Return True
    End Function

    ''' <summary>
    ''' Central reader behind most getters here: returns the value as text, or an empty string when
    ''' the key, the value or the read is missing or fails.
    ''' </summary>
    Private Shared Function GetRegistryKeyValue(ByVal subKey As String, ByVal valueName As String) _
        As String
        ' The bare Catch maps every error, including access denial, to an empty string, so callers
        ' cannot tell a failure from an unset value.
        Try
            ' Read-only open under HKCU; the subKey path is relative to that hive.
            Using regKey As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKey, False)

                ' Returning from inside the Using still disposes regKey; a Nothing handle is
                ' skipped by the Using.
                If regKey Is Nothing Then Return String.Empty
                Dim regValue As Object = regKey.GetValue(valueName)
                ' An empty stored string also comes back empty, so callers treat an empty value
                ' exactly like a missing one.
                If regValue Is Nothing Then Return String.Empty

                'Guard against INT vs string value being set accidentally
                Return Convert.ToString(regValue, CultureInfo.InvariantCulture)
            End Using
        Catch
            ' Returns String.Empty, the same as a missing value, so callers fall back to their
            ' defaults.
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Writes the value as a string after opening the key for writing or creating it; used by
    ''' SetRegistryKeys for each entry.
    ''' </summary>
    Private Shared Sub SetRegistryKeyValue(
        ByVal key As String, ByVal valueName As String, ByVal value As String)
        Try
            ' Opened writable because SetValue needs write access; CreateSubKey below also returns
            ' a writable handle.
            Dim regKey As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key, True)
            If regKey Is Nothing Then
                regKey = Global.Microsoft.Win32.Registry.CurrentUser.CreateSubKey(key)
            End If
            ' Passing a String makes SetValue store a REG_SZ.
            regKey.SetValue(valueName, value)
            ' When SetValue throws, Dispose is skipped and control goes straight to the warning.
            regKey.Dispose()
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Policy-aware text read: the value under Software\Policies\subKey wins, otherwise the one
    ''' under Software\subKey is used, otherwise an empty string.
    ''' </summary>
    Public Shared Function GetRegistryKeySoftwareValueWithPolicyCheck(
        ByVal subKey As String, ByVal valueName As String) As String

        ' GetRegistryKeyValue already turns its own errors into an empty string, so this handler
        ' only guards the string work around it.
        Try
            ' subKey must not start with "Software"; callers pass paths such as UserOptionsRegKey
            ' that carry no hive-level prefix.
            Dim sTempVal As String = GetRegistryKeyValue("Software\Policies\" & subKey, valueName)
            If String.IsNullOrEmpty(sTempVal) Then
                'If there is no value then default to the original policy value.
                GetRegistryKeySoftwareValueWithPolicyCheck = GetRegistryKeyValue("Software\" & subKey, valueName)
            Else
                ' A non-empty policy value is returned even when the user branch also holds one.
                GetRegistryKeySoftwareValueWithPolicyCheck = sTempVal
            End If
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Boolean form of the policy-check read: "1" or "True" in any case gives True, any other
    ''' non-empty text gives False, and a missing value gives blnDefault.
    ''' </summary>
    Public Shared Function GetRegistryKeySoftwareValueWithPolicyCheckBool(
        ByVal sSubKey As String, ByVal sValueName As String, Optional ByVal blnDefault As Boolean = True) As Boolean
        'The default value is true(in most cases it is true for this function): if the key is does not exist
        'then it should be created with a value of 1(true by default)or should not exist and the function will return
        'true as long as nobody disables anything on accident
        'If the key is ever set to 0 then something would exist so the value should return false.
        Dim sTempVal As String
        ' A read failure is traced and answered with blnDefault, the same as a missing value.
        Try
            ' Policies come first, so a policy "0" overrides a user "1"; an empty policy string
            ' falls back to the user branch.
            sTempVal = GetRegistryKeyValue("Software\Policies\" & sSubKey, sValueName)
            ' Only a missing or empty policy value falls back; "false" under the policy key stops
            ' the search.
            If String.IsNullOrEmpty(sTempVal) Then
                sTempVal = GetRegistryKeyValue("Software\" & sSubKey, sValueName)
            End If

            ' Neither branch has a value, so blnDefault is returned; for example,
            ' IsFunctionDisabled passes False, so nothing is disabled until a value exists.
            If String.IsNullOrEmpty(sTempVal) Then
                Return blnDefault
            End If

            ' DWORDs are read as text, so a DWORD 1 arrives here as "1"; a DWORD 2 or the text
            ' "yes" reaches Return False.
            If sTempVal.Equals("1", StringComparison.OrdinalIgnoreCase) OrElse
               sTempVal.Equals("True", StringComparison.OrdinalIgnoreCase) Then
                ' Assigning the function name and then using Exit Function returns True, the same
                ' as Return True.
                GetRegistryKeySoftwareValueWithPolicyCheckBool = True
                Exit Function
            End If
        Catch ex As Exception
            Trace.WriteError(
                $"GetRegistryKeySoftwareValueWithPolicyCheckBool - {Environment.NewLine}Error getting registry setting {sValueName} from {sSubKey}. Using default: {ex}")
            ' Returns blnDefault, the same as a missing value.
            Return blnDefault
        End Try

        ' Any stored value other than the two true forms ends here as False.
        Return False

    End Function

    ''' <summary>
    ''' Checks DisabledFunctionality under the policy then the user branch; only a stored "1" or
    ''' "True" for name disables the function.
    ''' </summary>
    Public Shared Function IsFunctionDisabled(ByVal name As String) As Boolean
        Return GetRegistryKeySoftwareValueWithPolicyCheckBool(RegistryLocations.rootBranch & "\DisabledFunctionality",
                                                              name, False)
    End Function

    ''' <summary>
    ''' LastList, LastServer, EmailSaveOptions, LastSite and LastDownloadLocation are each a string
    ''' value under PreferencesRegKey, read empty when unset.
    ''' </summary>
    Public Shared Function GetLastList() As String
        Const sLastList As String = "LastList"
        Return GetPreferencesRegistryKeyValue(sLastList)
    End Function

    Public Shared Function GetLastServer() As String
        Const sLastServer As String = "LastServer"
        Return GetPreferencesRegistryKeyValue(sLastServer)
    End Function

    ''' <summary>
    ''' The setters store through SetPreferencesRegistryValue, so a Nothing value is written as an
    ''' empty string rather than skipped.
    ''' </summary>
    Public Shared Sub SetLastServer(ByVal value As String)
        Const sLastServer As String = "LastServer"
        SetPreferencesRegistryValue(sLastServer, value)
    End Sub

    Public Shared Function GetEmailSaveOptionsSelection() As String
        Const sSave As String = "EmailSaveOptions"
        Return GetPreferencesRegistryKeyValue(sSave)
    End Function

    Public Shared Sub SetEmailSaveOptionsSelection(ByVal value As String)
        Const sLast As String = "EmailSaveOptions"
        SetPreferencesRegistryValue(sLast, value)
    End Sub

    Public Shared Function GetLastSite() As String
        Const sLastSite As String = "LastSite"
        Return GetPreferencesRegistryKeyValue(sLastSite)
    End Function

    Public Shared Sub SetLastSite(ByVal value As String)
        Const sLast As String = "LastSite"
        SetPreferencesRegistryValue(sLast, value)
    End Sub

    Public Shared Function GetLastDownloadLocation() As String
        Const sLastDownloadLocation As String = "LastDownloadLocation"
        Return GetPreferencesRegistryKeyValue(sLastDownloadLocation)
    End Function

    Public Shared Sub SetLastDownloadLocation(ByVal value As String)
        Const sLastDownloadLocation As String = "LastDownloadLocation"
        SetPreferencesRegistryValue(sLastDownloadLocation, value)
    End Sub

    ''' <summary>
    ''' Reads from the Preferences key only, with no policy lookup.
    ''' </summary>
    Public Shared Function GetPreferencesRegistryKeyValue(ByVal name As String) As String
        Return GetRegistryKeyValue(PreferencesRegKey, name)
    End Function

    ''' <summary>
    ''' Turning Nothing into an empty string makes the write clear the stored value; SetRegValue
    ''' would otherwise skip a Nothing value and keep the old one.
    ''' </summary>
    Public Shared Sub SetPreferencesRegistryValue(ByVal valueName As String, ByVal value As String)
        If value Is Nothing Then value = String.Empty
        SetRegValue(PreferencesRegKey, valueName, value)
    End Sub

    ''' <summary>
    ''' Generic writer: creates the key if needed, and lets SetValue infer the value kind from the
    ''' object, so a String becomes REG_SZ and an Integer a DWORD.
    ''' </summary>
    Public Shared Sub SetRegValue(ByVal keyPath As String, ByVal valueName As String, ByVal value As Object)
        Try
            ' A Nothing value leaves the stored value unchanged, with no write and no trace.
            If value Is Nothing Then Exit Sub

            Dim regKey As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, True)
            If regKey Is Nothing Then regKey = Global.Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath)

            ' valueName may be an empty string, which addresses the key's default value.
            regKey.SetValue(valueName, value)
            ' When SetValue throws, Dispose is skipped and the exception goes to the warning
            ' handler.
            regKey.Dispose()
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Reads HashDuplicateCheck under UserOptions through the policy check; a missing value gives
    ''' False.
    ''' </summary>
    Public Shared Function GetHashDuplicateCheck() As Boolean
        Const sHashDuplicateCheck As String = "HashDuplicateCheck"
        Dim sHashReg As String = GetRegistryKeySoftwareValueWithPolicyCheck(UserOptionsRegKey, sHashDuplicateCheck)
        ' An empty string means neither the policy nor the user branch holds the value.
        If sHashReg <> "" Then
            Try
                ' The value is read a second time for the conversion; CBool turns "1" or "True"
                ' into True and "0" into False.
                GetHashDuplicateCheck = CBool(GetRegistryKeySoftwareValueWithPolicyCheck(UserOptionsRegKey, sHashDuplicateCheck))
            Catch ex As InvalidCastException
                ' Text that CBool cannot convert, such as "maybe", counts as False.
                GetHashDuplicateCheck = False
            End Try
        Else
            GetHashDuplicateCheck = False
        End If

    End Function

    ''' <summary>
    ''' Width stored in Preferences as ColumnWidth_&lt;column&gt;, never smaller than 30: a missing
    ''' value or "12" gives 30, while "45*" gives 45.
    ''' </summary>
    Public Shared Function GetColumnWidth(ByVal column As String) As Double
        Const minWidth As Integer = 30

        Dim preferencesValue As String
        ' SetColumnWidth writes to the same value name, as a DWORD that the reader gets back as
        ' text.
        preferencesValue = GetPreferencesRegistryKeyValue(String.Format("ColumnWidth_{0}", column))

        If String.IsNullOrEmpty(preferencesValue) Then
            Return CDbl(minWidth)
        Else
            ' ConvertRegStringToInt allows star suffixes and decimals, and unparseable text gives
            ' 0, which the check below raises to the minimum.
            Dim width As Integer = ConvertRegStringToInt(preferencesValue)
            If width < minWidth Then
                Return CDbl(minWidth)
            Else
                Return Convert.ToDouble(width, CultureInfo.InvariantCulture)
            End If
        End If
    End Function

    ''' <summary>
    ''' Stores the width as a DWORD named ColumnWidth_&lt;columnName&gt; under Preferences, rounding
    ''' it to an Integer first.
    ''' </summary>
    Public Shared Sub SetColumnWidth(ByVal columnName As String, ByVal width As Double)
        Dim sSubKey As String
        Dim lWidth As Integer

        Try
            'Need to figure out width header name and save that to the registry using the header
            sSubKey = $"{PreferencesRegKey}"
            Dim subKeyHandle As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sSubKey, True)

            If subKeyHandle Is Nothing Then
                subKeyHandle = Global.Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sSubKey)
            End If

            ' CInt uses banker's rounding, so 120.5 becomes 120 and 121.5 becomes 122; a width
            ' beyond the Integer range throws into the warning handler.
            lWidth = CInt(width)
            ' Passing an Integer makes SetValue store a DWORD, not a string.
            subKeyHandle.SetValue(String.Format("ColumnWidth_{0}", columnName), lWidth)

            subKeyHandle.Dispose()
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Returns (height, width) percentages for the window type, or (0, 0) when nothing valid is
    ''' stored; SaveWindowSize writes the format parsed here.
    ''' </summary>
    Public Shared Function LoadWindowSize(ByVal windowTypeId As String) As (Integer, Integer)

        Dim key As String = CreateWindowSizeKey(windowTypeId)
        ' The value name is WindowSize_<windowTypeId> under WindowSettings, the same name
        ' SaveWindowSize uses.
        Dim regValue As String = GetRegistryKeyValue(WindowSettingsRegKey, key)

        ' (0, 0) is the "nothing stored" answer; callers have to treat it as no saved size.
        If String.IsNullOrWhiteSpace(regValue) Then Return (0, 0)

        ' RemoveEmptyEntries makes "40;;60" parse like "40;60", while "40;" keeps only one part.
        Dim lengths As String() = regValue.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        ' Anything other than exactly two parts, such as "40" or "40;60;10", gives (0, 0).
        If lengths.Length <> 2 Then Return (0, 0)

        Dim height As Integer = 0
        Dim width As Integer = 0
        ' A part that fails to parse stays 0, so "40;x" gives (40, 0); these parses use the
        ' current culture, not the invariant one used when saving.
        Integer.TryParse(lengths(0).Trim(), height)
        Integer.TryParse(lengths(1).Trim(), width)

        Return (height, width)

    End Function

    ''' <summary>
    ''' Best-effort integer from stored text: "120*" gives 120, "*50" gives 0, "12.7" rounds to 13,
    ''' and "1,234.5" parses as 1234.5, which CInt rounds to even, giving 1234.
    ''' </summary>
    Private Shared Function ConvertRegStringToInt(ByVal val As String) As Integer
        ' There seems to be some text, which is commonly a number followed by "*" after that currently
        ' stored in the registry.  Can't use CInt directly because of the "*" sometimes following the 
        ' number.
        If String.IsNullOrEmpty(val) Then
            ' Empty or Nothing input gives 0, the same result as text that cannot be parsed.
            Return 0
        End If

        Dim result As Integer

        Dim starIdx As Integer = val.IndexOf("*", StringComparison.OrdinalIgnoreCase)
        ' A leading star means there is no number before it.
        If starIdx = 0 Then
            Return 0
        ElseIf starIdx > 0 Then
            ' Only the text before the first star is kept, so "45*2" is read as 45.
            val = val.Substring(0, starIdx)
        End If

        ' The strict integer form is tried first, so "300" never goes through the floating-point
        ' path.
        If Integer.TryParse(val, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
            Return result
        End If

        Dim tempDouble As Double
        ' NumberStyles.Any allows grouping, exponent and currency signs under invariant rules;
        ' CInt uses banker's rounding and throws when the value exceeds the Integer range.
        If Double.TryParse(val, NumberStyles.Any, CultureInfo.InvariantCulture, tempDouble) Then
            Return CInt(tempDouble)
        End If
        ' Second chance under the user's culture, for a decimal comma such as "12,5" written under
        ' that culture.
        If Double.TryParse(val, NumberStyles.Any, CultureInfo.CurrentCulture, tempDouble) Then
            Return CInt(tempDouble)
        End If

        'Still did not parse so check for any extra numbers that might be concatenated in the string
        Dim index As Integer
        ' The last steps cut at the first separator and recurse on the shorter text, so every call
        ' either shortens val or ends.
        index = val.IndexOf(CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator, StringComparison.OrdinalIgnoreCase)
        ' Index 0 is excluded, so text that starts with the separator goes on to the next check
        ' instead of becoming empty.
        If (index > 0) Then
            val = val.Substring(0, index)
            Return ConvertRegStringToInt(val)
        End If

        index = val.IndexOf(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, StringComparison.OrdinalIgnoreCase)
        If (index > 0) Then
            val = val.Substring(0, index)
            Return ConvertRegStringToInt(val)
        End If

        ' A cut at the group separator drops everything after it, so "1,2x" becomes "1".
        index = val.IndexOf(CultureInfo.InvariantCulture.NumberFormat.NumberGroupSeparator, StringComparison.OrdinalIgnoreCase)
        If (index > 0) Then
            val = val.Substring(0, index)
            Return ConvertRegStringToInt(val)
        End If

        ' No parse and no separator to cut at, so the text yields 0.
        Return 0
    End Function

    ''' <summary>
    ''' Shared by LoadWindowSize and SaveWindowSize so both use the same value name; windowTypeId is
    ''' used exactly as given.
    ''' </summary>
    Private Shared Function CreateWindowSizeKey(ByVal windowTypeId As String) As String
        Return $"WindowSize_{windowTypeId}"
    End Function

    'Saves the window size, which is a percent value 0-100 to the registry
    'windowTypeId should be a unique key for the window type becuase the settings are stored by window type
    Public Shared Sub SaveWindowSize(
        ByVal heightPercentage As Integer,
        ByVal widthPercentage As Integer,
        ByVal windowTypeId As String)

        ' A blank windowTypeId exits at once, so no WindowSize_ value with an empty suffix is ever
        ' written.
        Try
            If String.IsNullOrWhiteSpace(windowTypeId) Then
                Exit Sub
            End If

            Dim subKeyHandle As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(WindowSettingsRegKey, True)

            If subKeyHandle Is Nothing Then
                subKeyHandle = Global.Microsoft.Win32.Registry.CurrentUser.CreateSubKey(WindowSettingsRegKey)
            End If

            ' Both sizes are clamped to 0 to 100, so (120, -5) is stored as "100;0".
            If heightPercentage > 100 Then heightPercentage = 100
            If heightPercentage < 0 Then heightPercentage = 0
            If widthPercentage > 100 Then widthPercentage = 100
            If widthPercentage < 0 Then widthPercentage = 0

            ' Invariant culture keeps the digits free of culture-specific characters, so the ';'
            ' split in LoadWindowSize sees only numbers.
            Dim heightString As String = heightPercentage.ToString(CultureInfo.InvariantCulture)
            Dim widthString As String = widthPercentage.ToString(CultureInfo.InvariantCulture)

            Dim percentages As String = $"{heightString};{widthString}"
            Dim key As String = CreateWindowSizeKey(windowTypeId)

            subKeyHandle.SetValue(key, percentages)
            ' Close releases the handle in the same way as Dispose in the other writers.
            subKeyHandle.Close()

        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored maximum height as a Double, or 90 when nothing is stored.
    ''' </summary>
    Public Shared Function GetProfilingControlContentMaxHeight() As Double
        Const KeyName As String = "ProfilingControlContentMaxHeight"
        Dim maxHeightString As String = GetPreferencesRegistryKeyValue(KeyName)
        If String.IsNullOrEmpty(maxHeightString) Then
            maxHeightString = "90"
        End If

        Return Convert.ToDouble(maxHeightString)
    End Function

    'Returns default GridLength for SaveToSharePointTreeView if reg key does not exist
    Public Shared Function GetSaveToSharePointTreeView() As GridLength
        ' SetSaveToSharePointTreeView writes this same value name under Preferences.
        Const SavedProperty As String = "SaveToSharePointTreeViewWidth"
        Dim tempGrid As GridLength = New GridLength(250)

        Try
            Dim width As String = GetPreferencesRegistryKeyValue(SavedProperty)

            If String.IsNullOrEmpty(width) Then
                Return tempGrid
            Else
                ' A trailing star is removed first, so "300*" reads as 300.
                width = width.TrimEnd("*"c)
                Dim lWidth As Integer = ConvertRegStringToInt(width)
                ' Unparseable text yields 0 from ConvertRegStringToInt and therefore ends at 250.
                lWidth = If(lWidth < 250, 250, lWidth)
                tempGrid = New GridLength(lWidth)
                Return tempGrid
            End If
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
            'Return a grid length regardless
            Return tempGrid
        End Try
    End Function
    ''' <summary>
    ''' Stores the tree view width as invariant text under Preferences; GetSaveToSharePointTreeView
    ''' raises anything below 250 back to 250 when reading.
    ''' </summary>
    Public Shared Sub SetSaveToSharePointTreeView(ByVal width As Double)
        Dim subKey As String = PreferencesRegKey
        Const savedProperty As String = "SaveToSharePointTreeViewWidth"

        Try
            ' Widths below 250 are kept exactly, for example 120.5, while larger ones are rounded,
            ' so 300.6 is stored as "301".
            Dim lWidth As Double = If(width < 250, width, CInt(width))

            Dim subKeyHandle As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKey, True)

            If subKeyHandle Is Nothing Then
                subKeyHandle = Global.Microsoft.Win32.Registry.CurrentUser.CreateSubKey(subKey)
            End If

            ' Width is a Double, so this test passes for every value and the write always happens.
            If Not IsNothing(width) Then
                ' Invariant culture writes "120.5" with a point, the form ConvertRegStringToInt
                ' parses first on load.
                subKeyHandle.SetValue(savedProperty, lWidth.ToString(CultureInfo.InvariantCulture))
            End If
            subKeyHandle.Close()
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Marks favorites as needing an update by deleting this user and machine's marker key under
    ''' FavoriteUpdates; GetFavoritesRequireUpdate reports True while the marker is absent.
    ''' </summary>
    Public Shared Sub SetFavoritesRequireUpdateOn()
        ' When the Preferences key is missing, subKeyHandle is Nothing and the first use throws,
        ' so the failure message below is traced and nothing is deleted.
        Try
            'Opens up the sub key responsible for determining if favorites need to be rewritten
            Dim subKeyHandle As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(PreferencesRegKey,
                                                                                                     True)

            'If the favorite update manager subkey does not exist, we create it
            Using existingUpdatesKey As RegistryKey = subKeyHandle.OpenSubKey("FavoriteUpdates")
                ' The handle from CreateSubKey is disposed at once because the key is reopened by
                ' full path below.
                If IsNothing(existingUpdatesKey) Then subKeyHandle.CreateSubKey("FavoriteUpdates").Dispose()
            End Using

            'Once we are assured that the favorite update manager key exists, we see if the uniqueMachineKey key exists.
            'If this machine already added the key, it does not need to add it again.
            'If the key already exists it is deleted.  
            Dim favoriteUpdatesKeyHandle As RegistryKey =
                    Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey($"{PreferencesRegKey}\FavoriteUpdates", True)
            ' The existence check comes first because DeleteSubKey throws when the subkey is
            ' absent.
            Dim machineKeyExists As Boolean
            ' The same ID is computed again at each use, so the calls need to return one stable
            ' value for the checks to match.
            Using machineKey As RegistryKey = favoriteUpdatesKeyHandle.OpenSubKey(HashUtils.GetUniqueUserMachineID())
                machineKeyExists = Not IsNothing(machineKey)
            End Using
            If machineKeyExists Then _
                favoriteUpdatesKeyHandle.DeleteSubKey(HashUtils.GetUniqueUserMachineID())
            ' Both handles are disposed only on the normal path; when an earlier step throws, the
            ' catch handles the failure.
            favoriteUpdatesKeyHandle.Dispose()
            subKeyHandle.Dispose()

        Catch ex As Exception
            'NOTE:  Do not change this text -- code elsewhere will trace it out on failure to favorites
            Trace.WriteError(
                "Could not delete favorites update for " & Environment.UserName & " with hash : " &
                HashUtils.GetUniqueUserMachineID() & " favorites will not be updated in Outlook until this key is cleared.")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the update flag by creating this user and machine's marker key; CreateSubKey opens
    ''' FavoriteUpdates if it already exists, or creates it, Preferences included.
    ''' </summary>
    Public Shared Sub SetFavoritesRequireUpdateOff()
        Try
            Dim favoriteUpdatesKeyHandle As RegistryKey =
                    Global.Microsoft.Win32.Registry.CurrentUser.CreateSubKey($"{PreferencesRegKey}\FavoriteUpdates")

            'If the uniqueMachineKey key does not already exist, this machine has already added the hash.  
            'If it already exists the key is added.
            Using machineKey As RegistryKey = favoriteUpdatesKeyHandle.OpenSubKey(HashUtils.GetUniqueUserMachineID())
                ' Creating only when absent leaves an existing marker as it is, so calling this
                ' twice has the same effect as once.
                If IsNothing(machineKey) Then favoriteUpdatesKeyHandle.CreateSubKey(HashUtils.GetUniqueUserMachineID()).Dispose()
            End Using

            favoriteUpdatesKeyHandle.Dispose()
        Catch ex As Exception
            'NOTE:  Do not change this text -- code elsewhere will trace it out on failure to favorites
            Trace.WriteWarning(
                "Could not add favorites update key for " & Environment.UserName & " with hash : " &
                HashUtils.GetUniqueUserMachineID() & " favorites will always be updated in Outlook until this key is cleared.")
        End Try
    End Sub

    ''' <summary>
    ''' True means favorites still need an update; only the presence of the marker key for this user
    ''' and machine turns the answer to False.
    ''' </summary>
    Public Shared Function GetFavoritesRequireUpdate() As Boolean
        'Just in case the unique user ID can't be determined
        If String.IsNullOrEmpty(HashUtils.GetUniqueUserMachineID()) Then
            ' Without an ID no marker can be found, so an update is always asked for.
            Return True
        End If

        ' Built from the same pieces as in the On and Off setters, so all three address one marker
        ' key.
        Dim keyToCheck As String = $"{PreferencesRegKey}\FavoriteUpdates\{HashUtils.GetUniqueUserMachineID()}"
        ' Opened read-only; an exception here is not caught and reaches the caller.
        Using markerKey As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyToCheck)
            If IsNothing(markerKey) Then
                Return True
            Else
                'IF the key exists then we do NOT want to update our favorites.
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' The three assembly-list getters read their value under UserOptions through the policy check
    ''' and return it unchanged, with "" when it is missing or the read fails.
    ''' </summary>
    Public Shared Function GetExternalCustomFieldAssemblies() As String
        Const sCustomFields As String = "CustomFieldAssemblies"

        Try
            Dim sValue As String = GetRegistryKeySoftwareValueWithPolicyCheck(UserOptionsRegKey, sCustomFields)
            ' The If returns "" for "" and the value otherwise, so the result is the value itself.
            GetExternalCustomFieldAssemblies = If(sValue = "", "", sValue)
        Catch
            GetExternalCustomFieldAssemblies = ""
        End Try
    End Function

    Public Shared Function GetExternalCustomSearchFieldAssemblies() As String
        Const sCustomSearchFields As String = "CustomSearchFieldAssemblies"

        Try
            Dim sValue As String = GetRegistryKeySoftwareValueWithPolicyCheck(UserOptionsRegKey, sCustomSearchFields)
            GetExternalCustomSearchFieldAssemblies = If(sValue = "", "", sValue)
        Catch
            GetExternalCustomSearchFieldAssemblies = ""
        End Try
    End Function

    Public Shared Function GetExternalCustomCommandAssemblies() As String
        Const sCustomCommands As String = "CustomCommandAssemblies"

        Try
            Dim sValue As String = GetRegistryKeySoftwareValueWithPolicyCheck(UserOptionsRegKey, sCustomCommands)
            GetExternalCustomCommandAssemblies = If(sValue = "", "", sValue)
        Catch
            GetExternalCustomCommandAssemblies = ""
        End Try
    End Function

    ''' <summary>
    ''' Off unless a policy or user value of "1" or "True" turns it on.
    ''' </summary>
    Public Shared Function GetTreeSearchDocLibCheck() As Boolean
        Const ssTreeSearchDocLibCheck As String = "TreeSearchDocLibCheck"
        GetTreeSearchDocLibCheck = GetRegistryKeySoftwareValueWithPolicyCheckBool(UserOptionsRegKey,
                                                                                  ssTreeSearchDocLibCheck, False)

    End Function

    ''' <summary>
    ''' Boolean.GetHashCode gives 1 for True and 0 for False, so SetRegValue stores a DWORD 1 or 0,
    ''' which the Bool reader gets back as "1" or "0".
    ''' </summary>
    Public Shared Sub SetTreeSearchDocLibCheck(ByRef bVal As Boolean)
        Const ssTreeSearchDocLibCheck As String = "TreeSearchDocLibCheck"
        ' Built from softwareRoot and opened directly under HKCU, while the getter reads through
        ' the policy check with UserOptionsRegKey.
        Dim sSubKey As String = $"{RegistryLocations.softwareRoot}\UserOptions"
        SetRegValue(sSubKey, ssTreeSearchDocLibCheck, bVal.GetHashCode)
    End Sub

    ''' <summary>
    ''' Off unless a policy or user value of "1" or "True" turns it on.
    ''' </summary>
    Public Shared Function GetShowViewsInSearchSiteTree() As Boolean
        Const ssShowViewInSearchSiteTree As String = "ShowViewsInSearchSiteTree"
        GetShowViewsInSearchSiteTree = GetRegistryKeySoftwareValueWithPolicyCheckBool(UserOptionsRegKey,
                                                                                      ssShowViewInSearchSiteTree, False)

    End Function

    ''' <summary>
    ''' Culture name from UserOptions, policy first; blank or failed reads give "en-US".
    ''' </summary>
    Public Shared Function GetLanguageFromRegistry() As String
        Const sLanguageValueName As String = "Language"

        Try
            Dim language As String = GetRegistryKeySoftwareValueWithPolicyCheck(UserOptionsRegKey, sLanguageValueName)
            ' The stored text is returned as it stands and is not checked against known culture
            ' names.
            If String.IsNullOrWhiteSpace(language) Then Return "en-US"

            Return language
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
        End Try

        Return "en-US"
    End Function

    ''' <summary>
    ''' Read directly under rootBranch, not under UserOptions.
    ''' </summary>
    Public Shared Function GetVIPUser() As Boolean
        Const sVIPUser As String = "VIPUser"

        'Setting defaulting to disabled(false)
        Return GetRegistryKeySoftwareValueWithPolicyCheckBool(RegistryLocations.rootBranch, sVIPUser, False)

    End Function

    ''' <summary>
    ''' Returns the stored name as text, or an empty string when anything fails.
    ''' </summary>
    Public Shared Function DMFPlus_RedemptionDLLName() As String
        Try
            'Get a subkey node for the branch
            Dim mainSubKey As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegistryLocations.softwareRoot,
                                                                                                   False)
            Dim regValue As String
            Try
                ' When the key or the value is missing, the call or ToString throws, and the outer
                ' handler returns an empty string after a trace warning.
                regValue = mainSubKey.GetValue("DMFPlus_RedemptionDLLName").ToString()
            Finally
                ' The Finally disposes the key even when the read throws; the Nothing check covers
                ' a missing key.
                If mainSubKey IsNot Nothing Then mainSubKey.Dispose()
            End Try
            Return regValue
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads DMFSearchServer directly under softwareRoot with no policy lookup; a missing key or
    ''' value gives an empty string.
    ''' </summary>
    Public Shared Function GetSearchServer() As String
        Const sSearchServer As String = "DMFSearchServer"

        Try
            Dim mainSubKey As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegistryLocations.softwareRoot,
                                                                                                   False)
            ' Nothing was opened, so there is nothing to dispose on this early return.
            If mainSubKey Is Nothing Then Return String.Empty

            Dim regValue As Object = mainSubKey.GetValue(sSearchServer)
            If regValue Is Nothing Then
                mainSubKey.Dispose()
                Return String.Empty
            End If

            ' ToString of a DWORD gives its decimal text, so non-string values still come back
            ' readable.
            Dim result As String = regValue.ToString
            mainSubKey.Dispose()
            Return result
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' SetRegValue skips a Nothing serverName, which leaves the stored value unchanged rather than
    ''' clearing it.
    ''' </summary>
    Public Shared Sub SetSearchServer(ByVal serverName As String)
        Dim rootKey As String = RegistryLocations.softwareRoot
        Const subKeyName As String = "DMFSearchServer"
        SetRegValue(rootKey, subKeyName, serverName)
    End Sub

    ''' <summary>
    ''' Stores the widths for one context as a single string value under softwareRoot\ColumnWidths;
    ''' [100.4, 250.6] is stored as "100;251".
    ''' </summary>
    Public Shared Sub SaveColumnWidths(
        ByVal contextName As String,
        ByVal widths As IEnumerable(Of Double))
        'Each registry key value contains a semicolon separated list of widths
        'Each column width is in it's own registry value which contains the context name for the list

        Try
            Dim sSubKey As String = $"{RegistryLocations.softwareRoot}\ColumnWidths"

            Dim subKeyHandle As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sSubKey, True)
            If subKeyHandle Is Nothing Then
                subKeyHandle = Global.Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sSubKey)
            End If

            Dim columnWidths As List(Of String) = New List(Of String)
            For Each width As Double In widths
                ' CInt rounds each width half to even, so 120.5 is stored as 120, and a width
                ' beyond the Integer range throws into the warning handler.
                Dim columnWidth As String = CInt(width).ToString(CultureInfo.InvariantCulture)
                columnWidths.Add(columnWidth)
            Next

            ' An empty widths sequence stores an empty string, which GetColumnWidths then returns
            ' like a missing value.
            subKeyHandle.SetValue(contextName, String.Join(";", columnWidths))

            subKeyHandle.Close()
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Returns the raw "w1;w2;..." text written by SaveColumnWidths, or an empty string; splitting
    ''' it is left to the caller.
    ''' </summary>
    Public Shared Function GetColumnWidths(ByVal contextName As String) As String
        Dim columnWidthsRegistryPath As String = $"{RegistryLocations.softwareRoot}\ColumnWidths"
        Return GetRegistryKeyValue(columnWidthsRegistryPath, contextName)
    End Function

    ''' <summary>
    ''' Returns the stored shellTimeOut, or 10 when the key or value is missing or the read or
    ''' conversion fails.
    ''' </summary>
    Public Shared Function ShellTimeOut() As Integer
        'Get a subkey node for the branch
        Dim regSubKey As String = $"{RegistryLocations.softwareRoot}\Integration"

        Try
            ' Opened read-only, unlike the writable open in OpenWordWithShell for the same
            ' Integration key.
            Dim mainSubKey As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regSubKey, False)
            If mainSubKey Is Nothing Then
                Return 10
            End If

            'Get the timeout value stored in the Registry (if it exists).
            Dim retVal As Object
            Try
                ' The value is copied out before the Finally disposes the key, so the conversion
                ' below no longer needs the handle.
                retVal = mainSubKey.GetValue("shellTimeOut")
            Finally
                mainSubKey.Dispose()
            End Try

            If retVal Is Nothing Then
                'Return 10 (seconds) if no value is found
                Return 10
            Else
                ' A DWORD converts directly; text such as "abc" makes CInt throw, and the catch
                ' returns 10.
                Return CInt(retVal)
            End If
        Catch ex As Exception
            'If there is an error, just return the default value.
            Trace.WriteWarning(ex.ToString())
            Return 10
        End Try
    End Function

    ''' <summary>
    ''' Reads each named value from one branch under softwareRoot into a dictionary keyed by name,
    ''' with "" for any missing value.
    ''' </summary>
    Public Shared Function GetRegistryKeys(
        ByVal dmfSubBranch As String,
        ByVal keysToRetrieve As List(Of String)) _
        As Dictionary(Of String, String)
        Dim regKeyValues As Dictionary(Of String, String) = New Dictionary(Of String, String)
        For Each key As String In keysToRetrieve
            Dim value As String

            ' Trim drops leading and trailing backslashes, so "\Sub\" and "Sub" give the same
            ' path.
            value = GetRegistryKeyValue($"{RegistryLocations.softwareRoot}\{dmfSubBranch.Trim("\"c)}", key)
            ' Add throws ArgumentException when a name appears twice in keysToRetrieve, and
            ' nothing here catches it.
            regKeyValues.Add(key, value)
        Next

        Return (regKeyValues)
    End Function

    ''' <summary>
    ''' Writes each pair as a string value under softwareRoot\dmfSubBranch; a failure on one entry
    ''' is traced inside SetRegistryKeyValue and the loop goes on with the rest.
    ''' </summary>
    Public Shared Sub SetRegistryKeys(
        ByVal dmfSubBranch As String,
        ByVal keysToSet As Dictionary(Of String, String))

        'Root branch with dmfSubBranch
        For Each regKeyValue As KeyValuePair(Of String, String) In keysToSet
            SetRegistryKeyValue(
                $"{RegistryLocations.softwareRoot}\{dmfSubBranch.Trim("\"c)}", regKeyValue.Key, regKeyValue.Value)
        Next
    End Sub

    ''' <summary>
    ''' Reads a string under Preferences or a child of it; an empty preferencesSubKey means
    ''' Preferences itself.
    ''' </summary>
    Public Shared Function GetPreferenceValueAsString(ByVal key As String, Optional ByVal preferencesSubKey As String = "") _
        As String

        Dim regKey As String = GetPreferencesRegistryPath(preferencesSubKey)
        Return GetRegistryKeyValue(regKey, key)
    End Function

    ''' <summary>
    ''' Unlike SetPreferencesRegistryValue, a Nothing value is passed straight to SetValue, and any
    ''' resulting exception is traced with the key and value.
    ''' </summary>
    Public Shared Sub SetPreferenceValueAsString(
        ByVal key As String, ByVal value As String, Optional ByVal preferencesSubKey As String = "")

        Try
            Dim regKey As String = GetPreferencesRegistryPath(preferencesSubKey)
            Dim subKeyHandle As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regKey, True)
            If subKeyHandle Is Nothing Then
                subKeyHandle = Global.Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regKey)
            End If

            ' A String value is stored as REG_SZ.
            subKeyHandle.SetValue(key, value)
            subKeyHandle.Close()
        Catch exception As Exception
            Trace.WriteWarning($"Failed to set preference registry value '{value}' for key '{key}'. {exception}")
        End Try
    End Sub

    ''' <summary>
    ''' "" gives PreferencesRegKey and "Grid" gives PreferencesRegKey\Grid.
    ''' </summary>
    Private Shared Function GetPreferencesRegistryPath(ByVal preferencesSubKey As String) As String
        Return PreferencesRegKey & (If(String.IsNullOrEmpty(preferencesSubKey),
                                       String.Empty, $"\{preferencesSubKey}"))
    End Function

    ''' <summary>
    ''' The standard and Outlook sizes are stored under different value names but share the same
    ''' clamping rules in GetPreviewPanelSize and SavePreviewPanelSize.
    ''' </summary>
    Public Shared Function GetStandardPreviewPanelSize() As Integer
        Const sStandardKey As String = "PreviewPaneSize"
        Return GetPreviewPanelSize(sStandardKey)
    End Function

    Public Shared Sub SaveStandardPreviewPanelSize(ByVal size As Integer)
        Const sStandardKey As String = "PreviewPaneSize"
        SavePreviewPanelSize(size, sStandardKey)
    End Sub

    Public Shared Function GetOutlookPreviewPanelSize() As Integer
        Const sOutlookKey As String = "OutlookPreviewPaneSize"
        Return GetPreviewPanelSize(sOutlookKey)
    End Function

    Public Shared Sub SaveOutlookPreviewPanelSize(ByVal size As Integer)
        Const sOutlookKey As String = "OutlookPreviewPaneSize"
        SavePreviewPanelSize(size, sOutlookKey)
    End Sub

    ''' <summary>
    ''' Returns a percentage: blank or non-integer text gives 20, "3" gives 5, "95" is kept, and 100
    ''' or more gives 90.
    ''' </summary>
    Private Shared Function GetPreviewPanelSize(key As String) As Integer
        Dim sRegString As String = GetRegistryKeyValue(PreferencesRegKey, key)
        If String.IsNullOrWhiteSpace(sRegString) Then Return PreviewPanelSizeFallbackPercentage

        Dim size As Integer = PreviewPanelSizeMinPercentage
        ' The initial 5 is overwritten by TryParse either way; on failure the fallback of 20 is
        ' returned instead.
        If Not Integer.TryParse(sRegString, size) Then Return PreviewPanelSizeFallbackPercentage

        ' The minimum is applied before the upper check, so every parsed value lands at 5 or
        ' above.
        If size < PreviewPanelSizeMinPercentage Then
            Return PreviewPanelSizeMinPercentage
        End If

        'Word hides buttons if the preview is > 50% and < 90%
        If size >= 100 Then
            ' Values from 90 to 99 are returned unchanged; only 100 and above are mapped to 90.
            Return 90
        End If
        Return size
    End Function

    ''' <summary>
    ''' Stores the percentage as invariant text under Preferences after clamping it to 5 through
    ''' 100; on read, 100 is turned into 90.
    ''' </summary>
    Private Shared Sub SavePreviewPanelSize(ByVal size As Integer, key As String)
        Try

            Dim subKeyHandle As RegistryKey = Global.Microsoft.Win32.Registry.CurrentUser.OpenSubKey(PreferencesRegKey,
                                                                                                     True)
            If subKeyHandle Is Nothing Then
                subKeyHandle = Global.Microsoft.Win32.Registry.CurrentUser.CreateSubKey(PreferencesRegKey)
            End If

            'Make sure size is within the actual bounds 5 - 100%
            If size > 100 Then size = 100
            ' For example, 0 is stored as "5" and 150 as "100".
            If size < PreviewPanelSizeMinPercentage Then size = PreviewPanelSizeMinPercentage

            Dim sSize As String = size.ToString(CultureInfo.InvariantCulture)
            subKeyHandle.SetValue(key, sSize)
            subKeyHandle.Close()
        Catch ex As Exception
            Trace.WriteWarning(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Includes the hive name because My.Computer.Registry.GetValue takes a full path; version 16
    ''' gives the "16.0" branch.
    ''' </summary>
    Private Shared Function OutlookUserRegistryRoot(ByVal outlookVersion As Integer) As String
        Return $"HKEY_CURRENT_USER\SOFTWARE\Microsoft\Office\{outlookVersion}.0\Outlook"
    End Function

    ''' <summary>
    ''' Opening browser pane in Read mode crashes Word - this is the registry key control which triggers crash
    ''' </summary>
    Public Shared Function OutlookEnableRoamingFolderHomePages(ByVal outlookVersion As Integer) As Boolean
        ' Any failure is traced and treated as the setting being off.
        Try
            Dim name As String = $"{OutlookUserRegistryRoot(outlookVersion)}\Security"
            Const valueName As String = "EnableRoamingFolderHomepages"

            ' With a default of Nothing, a missing key and a missing value both return Nothing.
            Dim regValue As Object = My.Computer.Registry.GetValue(name, valueName, Nothing)

            ' A DWORD counts as on only when it equals 1; 2 gives False.
            If TypeOf regValue Is Integer Then
                Return DirectCast(regValue, Integer) = 1
            End If

            Dim value As String = If(regValue IsNot Nothing, regValue.ToString, Nothing)
            If value Is Nothing Then Return False

            ' String data counts as on only when it is exactly "1".
            Return value = "1"
        Catch ex As Exception
            Trace.WriteError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On multiple monitor systems Outlook sometimes tries to call RenderForMonitorDpi function
    ''' which is not supported prior to Windows 8.1 - this is the registry key control which triggers this crash.
    ''' </summary>
    Public Shared Function OutlookRenderForMonitorDpi(ByVal outlookVersion As Integer) As Boolean
        ' A missing, non-DWORD or unreadable value is treated as on.
        Try
            Dim name As String = $"{OutlookUserRegistryRoot(outlookVersion)}\Options"
            Const valueName As String = "RenderForMonitorDpi"

            Dim regValue As Object = My.Computer.Registry.GetValue(name, valueName, Nothing)

            ' Only DWORD data is honored, so a string "0" still reads as on.
            If Not TypeOf regValue Is Integer Then
                Return True 'Default value
            End If

            ' Any nonzero DWORD counts as on; only 0 turns the setting off.
            Return DirectCast(regValue, Integer) <> 0
        Catch ex As Exception
            Trace.WriteError(ex)
            Return True 'Default value
        End Try
    End Function
End Class
