''' <summary>
''' Lists installed releases of a product suite by probing a fixed sequence of Windows uninstall
''' registry entries and drawing one row of labels for each entry found. Form1_Load walks nine
''' entries in order. For each one it reads DisplayVersion, preferring the per-user hive and falling
''' back to the machine hive, stores the version and install mode in the slot ProbeSlot of two
''' parallel arrays, then calls CreateLable to add the name, version and mode labels. The field
''' InstalledRel counts rows drawn so far and sets each row's height, so it must be incremented
''' after every CreateLable call. If no row was drawn, CreateLableText shows a single notice
''' instead, and the refresh menu disposes every control, rebuilds the designer layout and runs the
''' load logic again.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Number of rows drawn during the current load. Each found entry adds one after its labels are
    ''' placed, and it stays 0 when nothing is found, which is what triggers the empty-state label
    ''' at the end of Form1_Load.
    ''' </summary>
    Private InstalledRel As Integer

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Sets the upper bound of the arrays below. VB array bounds are inclusive, so each array
        ' holds 11 slots (0 to 10), enough for the nine probes, which use slots 0 to 8.
        Dim SPBNo As Integer = 10  ' Hard coded to 10 supportable SPB Releases installed

        Dim UninstallADSKValue, UninstallADSKDispName As String
        ' Each probe reads DisplayVersion into its own variable. The WoW64 variables hold the
        ' machine-hive reading, whose path depends on DetectOSArch.
        Dim UninstallADSK16_2, UninstallADSK16_3, UninstallADSK16_3WoW64 As String
        Dim UninstallADSK16_4, UninstallADSK16_4WoW64, UninstallADSK16_5, UninstallADSK16_5WoW64 As String
        Dim UninstallADSK16_2_6, UninstallADSK16_2_6WoW64, UninstallADSK16_3_4, UninstallADSK16_3_4WoW64 As String
        Dim UninstallADSK16_4_2, UninstallADSK16_4_2WoW64, UninstallADSK16_5_2, UninstallADSK16_5_2WoW64 As String

        Dim RelNo(SPBNo) As Single
        ' DispArray and InstallMode are parallel arrays indexed by ProbeSlot. A probe writes the
        ' version and mode into its slot, and CreateLable reads that same slot back, so the write
        ' must come before the call; slots of entries not found stay Nothing.
        Dim DispArray(SPBNo), InstallMode(SPBNo), DetectOSArch As String
        ' Index of the current probe. It is advanced once after every probe whether or not
        ' anything was found, so each entry keeps a fixed slot regardless of how many rows were
        ' drawn before it.
        Dim ProbeSlot As Integer

        ProbeSlot = 0
        InstalledRel = 0

        ' Get OS Architecture of the System
        ' We will be using this using If-Else condition to decide from where to read SPB Release Registry Contents.
        ' In case of DetectOSArch = x86 Machine contents will be read from
        '     "HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall"
        ' In case of DetectOSArch = x64 Machine contents will be read from HKLM-Wow6432Node and HKCU.

        DetectOSArch = OSArchitecture

        ' Read Cadence SPB 16.2 Release Contents ( Uninstall {4A9D83F9-47C1-45EA-817A-3093F3AC61FE} )
        ' i) Inside HKEY_LOCAL_MACHINE Registry key.

        If DetectOSArch = "x86" Then

            ' Registry.GetValue returns Nothing when the key is absent, and the supplied default
            ' (also Nothing) when the value name is absent; assigned to a String, either case
            ' stays Nothing.
            UninstallADSKValue = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{4A9D83F9-47C1-45EA-817A-3093F3AC61FE}", "DisplayVersion", Nothing)

        Else

            ' Any answer other than x86, including Not Known, takes the Wow6432Node path, where
            ' Windows keeps uninstall entries written by 32-bit installers on a 64-bit system.
            UninstallADSKValue = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{4A9D83F9-47C1-45EA-817A-3093F3AC61FE}", "DisplayVersion", Nothing)

        End If

        RelNo(ProbeSlot) = 16.2
        ' In VB string comparison Nothing equals an empty string, so a missing key or value fails
        ' this test and the probe draws nothing. Only a non-empty DisplayVersion produces a row.
        If UninstallADSKValue <> "" Then
            DispArray(ProbeSlot) = UninstallADSKValue
            InstallMode(ProbeSlot) = "All Users"
            If DetectOSArch = "x86" Then
                ' The display name is read from the same key only after the version was found, so
                ' a key that has a DisplayName but no DisplayVersion is ignored.
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{4A9D83F9-47C1-45EA-817A-3093F3AC61FE}", "DisplayName", Nothing)
            Else
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{4A9D83F9-47C1-45EA-817A-3093F3AC61FE}", "DisplayName", Nothing)

            End If
            ' For this first probe both the slot and the row count are 0, so a match places its
            ' labels on the top row at y = 54.
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)

            ' Incremented only after a row is drawn, so the next match lands 30 pixels lower.
            InstalledRel = InstalledRel + 1

        End If
        ' Advanced unconditionally, keeping each slot tied to the probe's position in the sequence
        ' rather than to the number of matches.
        ProbeSlot = ProbeSlot + 1

        ' Read Cadence SPB 16.2 Update 6 Release Contents ( Uninstall {64D24684-9E7E-4876-B5E5-1E134996988D} )
        ' ii) Inside HKEY_LOCAL_MACHINE Registry key.

        If DetectOSArch = "x86" Then

            ' The first two entries are probed only in HKEY_LOCAL_MACHINE, so they are always
            ' reported as All Users and never as Per-User.
            UninstallADSK16_2 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{64D24684-9E7E-4876-B5E5-1E134996988D}", "DisplayVersion", Nothing)

        Else

            UninstallADSK16_2 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{64D24684-9E7E-4876-B5E5-1E134996988D}", "DisplayVersion", Nothing)

        End If

        RelNo(ProbeSlot) = 16.3
        If UninstallADSK16_2 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_2
            InstallMode(ProbeSlot) = "All Users"

            If DetectOSArch = "x86" Then
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{64D24684-9E7E-4876-B5E5-1E134996988D}", "DisplayName", Nothing)
            Else
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{64D24684-9E7E-4876-B5E5-1E134996988D}", "DisplayName", Nothing)
            End If
            ' Slot and row can differ. If the first probe found nothing, this call gets slot 1
            ' with InstalledRel 0, so its labels go on the top row at y = 54; had the first probe
            ' matched, InstalledRel would be 1 and y = 84.
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        End If
        ProbeSlot = ProbeSlot + 1

        ' Read Cadence SPB 16.3 Release Contents ( {35E8CBC7-B96E-4BF1-A93D-7631688B219B} )
        ' i) Inside HKEY_CURRENT_USER Registry key.
        ' ii) Inside HKEY_LOCAL_MACHINE Registry key.

        UninstallADSK16_3 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{35E8CBC7-B96E-4BF1-A93D-7631688B219B}", "DisplayVersion", Nothing)
        ' Both hives are read up front, but the machine-hive value is used only when the per-user
        ' one is empty. A per-user install therefore wins, and at most one row appears per probe.
        If DetectOSArch = "x86" Then
            UninstallADSK16_3WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{35E8CBC7-B96E-4BF1-A93D-7631688B219B}", "DisplayVersion", Nothing)
        Else
            UninstallADSK16_3WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{35E8CBC7-B96E-4BF1-A93D-7631688B219B}", "DisplayVersion", Nothing)
        End If

        RelNo(ProbeSlot) = 16.4
        ' The per-user entry is checked first. A non-empty HKEY_CURRENT_USER DisplayVersion marks
        ' the row Per-User and takes the name from that same hive.
        If UninstallADSK16_3 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_3
            InstallMode(ProbeSlot) = "Per-User"
            UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{35E8CBC7-B96E-4BF1-A93D-7631688B219B}", "DisplayName", Nothing)

            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        ElseIf UninstallADSK16_3WoW64 <> "" Then
            ' Reached only when the per-user value is empty or missing; the machine-hive entry is
            ' then shown as All Users.
            DispArray(ProbeSlot) = UninstallADSK16_3WoW64
            InstallMode(ProbeSlot) = "All Users"
            ' The name lookup repeats the architecture test so that it reads from the same hive
            ' path that produced the version.
            If DetectOSArch = "x86" Then
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{35E8CBC7-B96E-4BF1-A93D-7631688B219B}", "DisplayName", Nothing)
            Else
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{35E8CBC7-B96E-4BF1-A93D-7631688B219B}", "DisplayName", Nothing)
            End If
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        End If
        ProbeSlot = ProbeSlot + 1


        ' Read Cadence SPB 16.4 Release Contents ( UninstallValue {1EC43839-8D5F-4576-A0E3-30CEFD208A04} )
        ' i) Inside HKEY_CURRENT_USER Registry key.
        ' ii) Inside HKEY_LOCAL_MACHINE Registry key.

        UninstallADSK16_4 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{1EC43839-8D5F-4576-A0E3-30CEFD208A04}", "DisplayVersion", Nothing)
        ' Every remaining block follows the same order: read both hives, fill the slot, draw the
        ' row, count it, then advance the slot. A new entry needs its own block, and its slot must
        ' stay within the arrays' upper bound.
        If DetectOSArch = "x86" Then
            UninstallADSK16_4WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{1EC43839-8D5F-4576-A0E3-30CEFD208A04}", "DisplayVersion", Nothing)
        Else
            UninstallADSK16_4WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{1EC43839-8D5F-4576-A0E3-30CEFD208A04}", "DisplayVersion", Nothing)
        End If

        RelNo(0) = 16.5
        If UninstallADSK16_4 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_4
            InstallMode(ProbeSlot) = "Per-User"
            UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{1EC43839-8D5F-4576-A0E3-30CEFD208A04}", "DisplayName", Nothing)
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        ElseIf UninstallADSK16_4WoW64 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_4WoW64
            InstallMode(ProbeSlot) = "All Users"
            If DetectOSArch = "x86" Then
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{1EC43839-8D5F-4576-A0E3-30CEFD208A04}", "DisplayName", Nothing)
            Else
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{1EC43839-8D5F-4576-A0E3-30CEFD208A04}", "DisplayName", Nothing)
            End If
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        End If
        ProbeSlot = ProbeSlot + 1

        ' Read Cadence SPB 16.5 Release Contents (  {4CA5F148-A11D-4D37-A2D3-CCFC671F113C} )
        ' i) Inside HKEY_CURRENT_USER Registry key.
        ' ii) Inside HKEY_LOCAL_MACHINE Registry key.

        UninstallADSK16_5 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{4CA5F148-A11D-4D37-A2D3-CCFC671F113C}", "DisplayVersion", Nothing)
        If DetectOSArch = "x86" Then
            UninstallADSK16_5WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{4CA5F148-A11D-4D37-A2D3-CCFC671F113C}", "DisplayVersion", Nothing)

        Else
            UninstallADSK16_5WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{4CA5F148-A11D-4D37-A2D3-CCFC671F113C}", "DisplayVersion", Nothing)
        End If

        RelNo(1) = 16.6
        ' The InstallMode text tells which hive supplied the version: Per-User for
        ' HKEY_CURRENT_USER, All Users for HKEY_LOCAL_MACHINE.
        If UninstallADSK16_5 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_5
            InstallMode(ProbeSlot) = "Per-User"
            UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{4CA5F148-A11D-4D37-A2D3-CCFC671F113C}", "DisplayName", Nothing)
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        ElseIf UninstallADSK16_5WoW64 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_5WoW64
            InstallMode(ProbeSlot) = "All Users"
            If DetectOSArch = "x86" Then
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{4CA5F148-A11D-4D37-A2D3-CCFC671F113C}", "DisplayName", Nothing)
            Else
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{4CA5F148-A11D-4D37-A2D3-CCFC671F113C}", "DisplayName", Nothing)
            End If
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        End If
        ' ProbeSlot is 5 after this line, the slot used by the next probe.
        ProbeSlot = ProbeSlot + 1

        ' Read Cadence SPB 16.2 Update 6 Release Contents ( Uninstall {B4D762E1-F7EA-4BC0-8BDC-6D1A0B26E1B8} )
        ' i) Inside HKEY_CURRENT_USER Registry key.
        ' ii) Inside HKEY_LOCAL_MACHINE Registry key.

        UninstallADSK16_2_6 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{B4D762E1-F7EA-4BC0-8BDC-6D1A0B26E1B8}", "DisplayVersion", Nothing)
        If DetectOSArch = "x86" Then
            UninstallADSK16_2_6WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{B4D762E1-F7EA-4BC0-8BDC-6D1A0B26E1B8}", "DisplayVersion", Nothing)
        Else
            UninstallADSK16_2_6WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{B4D762E1-F7EA-4BC0-8BDC-6D1A0B26E1B8}", "DisplayVersion", Nothing)
        End If

        RelNo(1) = 16.2 ' 16.2.229  --> For SPB 16.2 Update 6 as it adds one more digit after "."
        If UninstallADSK16_2_6 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_2_6
            InstallMode(ProbeSlot) = "Per-User"
            UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{B4D762E1-F7EA-4BC0-8BDC-6D1A0B26E1B8}", "DisplayName", Nothing)
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        ElseIf UninstallADSK16_2_6WoW64 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_2_6WoW64
            InstallMode(ProbeSlot) = "All Users"
            If DetectOSArch = "x86" Then
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{B4D762E1-F7EA-4BC0-8BDC-6D1A0B26E1B8}", "DisplayName", Nothing)
            Else
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{B4D762E1-F7EA-4BC0-8BDC-6D1A0B26E1B8}", "DisplayName", Nothing)

            End If
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        End If
        ProbeSlot = ProbeSlot + 1

        ' Read Cadence SPB 16.3 Update 4 Release Contents ( Uninstall {B1879705-7E0C-4785-A100-B8FCEAA038EF} )
        ' i) Inside HKEY_CURRENT_USER Registry key.
        ' ii) Inside HKEY_LOCAL_MACHINE Registry key.
        UninstallADSK16_3_4 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{B1879705-7E0C-4785-A100-B8FCEAA038EF}", "DisplayVersion", Nothing)
        If DetectOSArch = "x86" Then
            ' The machine-hive read happens even when the per-user value is present; in that case
            ' its result is simply not used.
            UninstallADSK16_3_4WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{B1879705-7E0C-4785-A100-B8FCEAA038EF}", "DisplayVersion", Nothing)
        Else
            UninstallADSK16_3_4WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{B1879705-7E0C-4785-A100-B8FCEAA038EF}", "DisplayVersion", Nothing)
        End If

        RelNo(1) = 16.3
        If UninstallADSK16_3_4 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_3_4
            InstallMode(ProbeSlot) = "Per-User"
            UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{B1879705-7E0C-4785-A100-B8FCEAA038EF}", "DisplayName", Nothing)
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        ElseIf UninstallADSK16_3_4WoW64 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_3_4WoW64
            InstallMode(ProbeSlot) = "All Users"
            If DetectOSArch = "x86" Then
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{B1879705-7E0C-4785-A100-B8FCEAA038EF}", "DisplayName", Nothing)
            Else
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{B1879705-7E0C-4785-A100-B8FCEAA038EF}", "DisplayName", Nothing)
            End If
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        End If
        ProbeSlot = ProbeSlot + 1

        ' Read Cadence SPB 16.4 Update 2 Release Contents ( {09AB0B35-9138-4765-900C-28FC4011058E} )
        ' i) Inside HKEY_CURRENT_USER Registry key.
        ' ii) Inside HKEY_LOCAL_MACHINE Registry key.


        UninstallADSK16_4_2 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{09AB0B35-9138-4765-900C-28FC4011058E}", "DisplayVersion", Nothing)
        If DetectOSArch = "x86" Then
            UninstallADSK16_4_2WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{09AB0B35-9138-4765-900C-28FC4011058E}", "DisplayVersion", Nothing)
        Else
            UninstallADSK16_4_2WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{09AB0B35-9138-4765-900C-28FC4011058E}", "DisplayVersion", Nothing)
        End If

        RelNo(1) = 16.5
        If UninstallADSK16_4_2 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_4_2
            InstallMode(ProbeSlot) = "Per-User"
            UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{09AB0B35-9138-4765-900C-28FC4011058E}", "DisplayName", Nothing)
            ' CreateLable only adds controls and works on its own copy of the count, so the
            ' increment below is what moves later rows down.
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        ElseIf UninstallADSK16_4_2WoW64 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_4_2WoW64
            InstallMode(ProbeSlot) = "All Users"
            If DetectOSArch = "x86" Then
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{09AB0B35-9138-4765-900C-28FC4011058E}", "DisplayName", Nothing)
            Else
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{09AB0B35-9138-4765-900C-28FC4011058E}", "DisplayName", Nothing)

            End If
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        End If
        ' The final probe uses slot 8, within the arrays' upper bound of 10.
        ProbeSlot = ProbeSlot + 1

        ' Read Cadence SPB 16.5 Update 2 Release Contents( {12C79350-444D-48E0-B05C-1E610FF17F1A} )
        ' i) Inside HKEY_CURRENT_USER Registry key.
        ' ii) Inside HKEY_LOCAL_MACHINE Registry key.

        UninstallADSK16_5_2 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{12C79350-444D-48E0-B05C-1E610FF17F1A}", "DisplayVersion", Nothing)
        If DetectOSArch = "x86" Then
            UninstallADSK16_5_2WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{12C79350-444D-48E0-B05C-1E610FF17F1A}", "DisplayVersion", Nothing)
        Else
            UninstallADSK16_5_2WoW64 = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{12C79350-444D-48E0-B05C-1E610FF17F1A}", "DisplayVersion", Nothing)
        End If

        RelNo(1) = 16.6
        If UninstallADSK16_5_2 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_5_2
            InstallMode(ProbeSlot) = "Per-User"
            UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Uninstall\{12C79350-444D-48E0-B05C-1E610FF17F1A}", "DisplayName", Nothing)
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        ElseIf UninstallADSK16_5_2WoW64 <> "" Then
            DispArray(ProbeSlot) = UninstallADSK16_5_2WoW64
            InstallMode(ProbeSlot) = "All Users"
            If DetectOSArch = "x86" Then
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\{12C79350-444D-48E0-B05C-1E610FF17F1A}", "DisplayName", Nothing)
            Else
                UninstallADSKDispName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{12C79350-444D-48E0-B05C-1E610FF17F1A}", "DisplayName", Nothing)
            End If
            CreateLable(RelNo, ProbeSlot, InstalledRel, DispArray, InstallMode, UninstallADSKDispName)
            InstalledRel = InstalledRel + 1
        End If
        ' InstalledRel still being 0 means none of the nine probes found a DisplayVersion, so the
        ' notice label takes the place of an empty table.
        If InstalledRel = 0 Then
            CreateLableText()
        End If
    End Sub


    ''' <summary>
    ''' Adds one table row of three labels to the form: the display name, the version from readValue
    ''' at RelCount, and the install mode from InstallMode at RelCount. The row's height comes from
    ''' the InstalledRel argument, which shadows the field, so the count passed by the caller
    ''' positions the row.
    ''' </summary>
    Public Sub CreateLable(ByVal RelNo() As Single, ByVal RelCount As Integer, ByVal InstalledRel As Integer, ByVal readValue() As String, ByVal InstallMode() As String, ByVal DisplayName As String)

        ' declare new label for Release # column
        Dim labelRelNo As New Windows.Forms.Label()
        ' Rows step down by 30 pixels. The +1 means even the first row (InstalledRel 0) sits at y
        ' = 54, and the third row (InstalledRel 2) sits at 24 + 3 * 30 = 114.
        labelRelNo.Location = New Point(25, 24 + ((InstalledRel + 1) * 30))
        labelRelNo.Size = New Size(150, 25)
        ' DisplayName is Nothing when the key lacks that value; the label then shows no text.
        labelRelNo.Text = DisplayName
        Me.Controls.Add(labelRelNo)

        ' declare new label for Version column
        Dim labelVersion As New Windows.Forms.Label()
        ' The columns sit at x = 25, 225 and 420, and all three labels share the row's y value so
        ' they line up horizontally.
        labelVersion.Location = New Point(225, 24 + ((InstalledRel + 1) * 30))
        labelVersion.Size = New Size(99, 25)
        ' readValue is the caller's DispArray. RelCount must be a slot the caller has just filled,
        ' otherwise the label shows the empty text of an unset slot.
        labelVersion.Text = readValue(RelCount)
        Me.Controls.Add(labelVersion)

        ' declare new label for Installation Mode column
        Dim labelMode As New Windows.Forms.Label()
        labelMode.Location = New Point(420, 24 + ((InstalledRel + 1) * 30))
        labelMode.Size = New Size(99, 25)
        ' Labels are added straight to Me.Controls and never removed one by one; the refresh
        ' handler clears them by disposing every control on the form.
        labelMode.Text = InstallMode(RelCount)

        Me.Controls.Add(labelMode)     ' Add labelMode to Form1.  

    End Sub

    ''' <summary>
    ''' Reports the bitness of the running process from the pointer size: 4 bytes gives x86 and 8
    ''' gives x64. A 32-bit build on 64-bit Windows therefore answers x86 and reads the plain
    ''' Software paths, which Windows registry redirection maps to the 32-bit view for such a
    ''' process.
    ''' </summary>
    Public Shared ReadOnly Property OSArchitecture() As String
        Get
            Select Case IntPtr.Size
                Case 4 : Return "x86"
                Case 8 : Return "x64"
                ' Any other pointer size returns Not Known, which Form1_Load treats like x64
                ' because it only tests for x86.
                Case Else : Return "Not Known"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Shows the empty-state message in a fixed 300 by 40 box at (180, 125). It is called only when
    ''' no rows were drawn, so it never overlaps the table.
    ''' </summary>
    Public Sub CreateLableText()
        Dim labelNoSPB As New Windows.Forms.Label()

        labelNoSPB.Location = New Point(180, 125)
        labelNoSPB.Size = New Size(300, 40)
        labelNoSPB.Text = "No Cadence SPB Releases are installed"
        Me.Controls.Add(labelNoSPB)
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        ' Application.Exit closes all open forms, including any About windows, and ends the
        ' message loop.
        Application.Exit()
    End Sub

    Private Sub RefreshToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim ctlcollection As ControlCollection = Me.Controls

            For i As Integer = ctlcollection.Count To 1 Step -1
                ctlcollection.Item(0).Dispose()
            Next

            Me.InitializeComponent()
            Me.Form1_Load(Nothing, Nothing)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        ' Each click creates a new About form and shows it modelessly, so Form1 stays usable and
        ' several About windows can be open at once.
        Dim ad As New About
        ad.Show()
    End Sub

    Private Sub RefreshToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshToolStripMenuItem1.Click
        Try
            Dim ctlcollection As Control.ControlCollection = Me.Controls

            ' Disposing a control removes it from its parent's collection, so the rest shift down
            ' and index 0 always holds the next one. Looping as many times as the original count
            ' disposes every control, including the menu.
            For i As Integer = ctlcollection.Count To 1 Step -1
                ctlcollection.Item(0).Dispose()
            Next

            ' InitializeComponent rebuilds the designer controls on the now empty form, including
            ' the menu and its WithEvents handler wiring, before the load logic adds fresh rows.
            Me.InitializeComponent()
            ' Form1_Load resets InstalledRel to 0, so rows start again at the top. It never reads
            ' sender or e, so Nothing is passed for both.
            Me.Form1_Load(Nothing, Nothing)
        Catch ex As Exception
            ' Any exception during the rebuild is shown in full, stack trace included, in a
            ' message box instead of ending the program.
            MsgBox(ex.ToString)
        End Try

    End Sub
End Class
