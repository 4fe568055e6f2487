Imports System.IO
Module Module1

    ''' <summary>
    ''' Finds the install folder, downloads a replacement executable into it, then swaps that
    ''' download in as FE2.exe.
    ''' </summary>
    Sub Main()
        Dim folders As String()
        If Directory.Exists("C:\Program Files\Fennotra") Then
            folders = Directory.GetDirectories("C:\Program Files\Fennotra")
        Else
            ' An empty array makes the search loop run zero times when the install root is
            ' missing.
            folders = New String() {}
        End If
        Dim folder As String
        Dim FE2path As String
        For Each folder In folders
            ' This is a substring test, so the first subfolder whose full path contains this text
            ' wins.
            If folder.Contains("Fahras Ijtihadat 2") Then
                FE2path = folder
                Exit For
            End If
        Next
        Dim FE2exist As Boolean = File.Exists(FE2path & "\FE2.exe")
        Dim fimanneeExist As Boolean = File.Exists("C:\Windows\fim2ilah\fimanneetahdith.txt")
        ' Patching needs both FE2.exe in the found folder and the marker file under the Windows
        ' folder.
        If FE2exist And fimanneeExist Then
            Try
                ' A path containing "wd" gets the wd build; any other gets the reg build.
                If FE2path.Contains("wd") Then
                    My.Computer.Network.DownloadFile("http://www.fennotra.example/FE/patch 2.08/wd version.exe", FE2path & "\FE2mom.exe")
                Else
                    My.Computer.Network.DownloadFile("http://www.fennotra.example/FE/patch 2.08/reg version.exe", FE2path & "\FE2mom.exe")
                End If
            Catch ex As Exception
                MsgBox("Connection error. Cannot install this patch.", , "Fahras 2.08")
                Exit Sub
            End Try
            ' The old file is deleted first because File.Move throws when the destination exists.
            If File.Exists(FE2path & "\FE2.exe") Then
                File.Delete(FE2path & "\FE2.exe")
            End If
            If File.Exists(FE2path & "\FE2mom.exe") Then
                File.Move(FE2path & "\FE2mom.exe", FE2path & "\FE2.exe")
            End If
            MsgBox("Fahras 2.08 was successfully installed", , "Fahras 2.08")
        Else
            MsgBox("Cannot locate a valid version of Fahras Ijtihadat to upgrade it", , "Fahras 2.08")
        End If
    End Sub


End Module
