' Starts the program by finding PlusCE?.xml files beside the executable, showing a selection
' dialog when more than one exists, then opening the main menu unless its update check returns
' True.
Option Strict On
Option Explicit On 

Imports System.IO
Imports System.Reflection

Module mdPlusCE

    Sub Main()
        ' The assembly's CodeBase gives the executable's folder, so the file search does not
        ' depend on the current working directory.
        Dim ActualDirectory As New DirectoryInfo(Path.GetDirectoryName(New Uri([Assembly].GetExecutingAssembly().GetName().CodeBase).LocalPath))
        Dim oFileInfo() As FileInfo

        Dim fpSel As fpSelCnn


        oFileInfo = ActualDirectory.GetFiles("PlusCE?.xml")

        If oFileInfo.Length > 1 Then
            fpSel = New fpSelCnn()
            fpSel.ShowDialog()
            fpSel = Nothing
        End If

        Dim oMenGen As New fpMenGen()

        Dim bExit As Boolean
            
        ' When this returns True, the menu is never loaded or shown.
        bExit = oMenGen.ControlloAggiornamento()

        If Not bExit Then
            oMenGen.LoadForm()
            oMenGen.ShowDialog()
        End If


    End Sub


End Module
