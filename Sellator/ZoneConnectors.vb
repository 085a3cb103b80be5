''' <summary>
''' Holds one ZoneConnector per device zone, numbered from 1, and lets a phase definition file
''' override each zone's default cyclic phase. The constructor builds the list first and then reads
''' the file from the system path, so entries in the file win over the defaults.
''' ImportPhaseDefinitionFile copies a new file into the system path and also into a config
''' directory on the root filesystem. An already built list is not updated by an import; it picks up
''' the file only when a new list is constructed.
''' </summary>
Public Class ZoneConnectors
    Inherits List(Of ZoneConnector)

    Private m_DeviceZoneCount As Integer

    '-- alle Zonen eines Gerätes initialisieren
    Friend Sub New(ByVal DeviceZoneCount As Integer)
        m_DeviceZoneCount = DeviceZoneCount
        For i As Integer = 0 To DeviceZoneCount - 1
            ' Index i holds zone i + 1, which LoadPhaseDefinitionFile relies on when it looks up
            ' Item(ZoneNo - 1).
            MyBase.Add(New ZoneConnector(i + 1))
        Next
        ' Must run after all zones are added, otherwise Item lookups would throw and the catch
        ' would abandon the rest of the file.
        LoadPhaseDefinitionFile()
    End Sub


    Public ReadOnly Property PhaseDefinitionFilename As String
        Get
            Return "Phases.def"
        End Get
    End Property
    Public Function ImportPhaseDefinitionFile(SourceFile As IO.FileInfo) As Boolean
        If SourceFile.Exists Then
            ' Overwrites any existing file, and the method still returns True if the remount block
            ' below fails, because its exceptions are swallowed.
            SourceFile.CopyTo(IO.Path.Combine(clsMain.SystemPath.FullName, PhaseDefinitionFilename), True)
            Try
                ' The root is remounted writable for the copy, synced, then remounted read-only;
                ' each WaitForExit keeps these steps in order.
                Process.Start("/bin/mount", "-o remount,rw /").WaitForExit()
                SourceFile.CopyTo("/home/Config/Phases.def", True)
                Process.Start("/bin/sync").WaitForExit()
                Process.Start("/bin/mount", "-o remount,ro /").WaitForExit()
            Catch ex As Exception
            End Try
            Return True
        Else
            Return False
        End If
    End Function
    Public Function isPhaseDefinitionAvailable() As Boolean
        Return IO.File.Exists(IO.Path.Combine(clsMain.SystemPath.FullName, PhaseDefinitionFilename))
    End Function
    Private Function LoadPhaseDefinitionFile() As Boolean
        Dim StreamReader As IO.StreamReader = Nothing
        Try
            Dim path As String = IO.Path.Combine(clsMain.SystemPath.FullName, PhaseDefinitionFilename)
            If IO.File.Exists(path) Then
                StreamReader = New IO.FileInfo(path).OpenText
                Dim line As String

                While Not StreamReader.EndOfStream
                    line = StreamReader.ReadLine()
                    If line <> "" Then

                        ' Fields are zone number, L1 marker and L2 marker. A non-empty second
                        ' field wins even if the third is also set: "4;x;x" gives L1, "4;;x" gives
                        ' L2, and "4" or "4;;" gives L3.
                        Dim PhaseArray As String() = line.Split(CChar(";"))

                        If PhaseArray.Length > 0 Then
                            If IsNumeric(PhaseArray(0)) Then
                                Dim PhaseToSet As SellatorBase.ePhaseConnector = SellatorBase.ePhaseConnector.L3
                                Dim ZoneNo As Integer = CInt(PhaseArray(0))

                                ' Zone numbers outside 1 to the device zone count are skipped
                                ' silently, so such a line leaves every zone unchanged.
                                If ZoneNo > 0 And ZoneNo <= m_DeviceZoneCount Then

                                    If PhaseArray.Length > 1 AndAlso PhaseArray(1) <> "" Then
                                        PhaseToSet = SellatorBase.ePhaseConnector.L1
                                    Else
                                        If PhaseArray.Length > 2 AndAlso PhaseArray(2) <> "" Then
                                            PhaseToSet = SellatorBase.ePhaseConnector.L2
                                        Else
                                            PhaseToSet = SellatorBase.ePhaseConnector.L3
                                        End If
                                    End If

                                    Item(ZoneNo - 1).InitConnectorByDefinitionFile(PhaseToSet)
                                End If
                            End If
                        End If

                    End If
                End While
                StreamReader.Close()
                StreamReader = Nothing

                Return True
            End If
            ' Without a file the cyclic defaults stay and the result is False. A read error also
            ' returns False, but zones already set by earlier lines keep their new phases.
            Return False

        Catch ex As Exception
            If StreamReader IsNot Nothing Then StreamReader.Close()
            Return False
        End Try

    End Function
End Class
