' Shared helpers for the configuration program: message-box shortcuts, the activation handle
' handed to the HL7 controller, and an empty measurements table shaped for EdanProfile.
Imports System.Data.SqlClient
Imports System.Security
Imports System.Windows.Forms
Imports SchemaEngineAPI
Imports UltraPortCalviRex472
Imports UltraPortCalviRex472.UltraPortHL7Controller

Module ModMain

    ''' <summary>
    ''' Passed to the UltraPortHL7Controller that EdanProfile.VerifyAPIKey builds for its key
    ''' reader.
    ''' </summary>
    Friend ACTIVATIONHANDLE As String = "ACTIVATE-KEY-PLACEHOLDER"
    Friend DropDeadDate As Date = CDate("2020-10-31")

    Public Sub ErrorBox(sMsg As String, Optional sTitle As String = "Error")
        MessageBox.Show(sMsg, sTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
    Public Sub InfoBox(sMsg As String, Optional sTitle As String = "Info")
        MessageBox.Show(sMsg, sTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    ''' <summary>
    ''' Columns match what EdanProfile.SetListOfMeasurements reads back, and the view is sorted by
    ''' MEASUREMENT so that method walks rows in name order; Nothing is returned if building fails.
    ''' </summary>
    Public Function BlankMeasurementsTable() As DataTable
        Try
            Dim dTbl As New DataTable
            dTbl.Columns.Add(New DataColumn("MEASUREMENT", GetType(String)))
            dTbl.Columns.Add(New DataColumn("DISPLAYVALUE", GetType(String)))
            dTbl.Columns.Add(New DataColumn("ISENABLED", GetType(Boolean)))
            dTbl.DefaultView.Sort = "MEASUREMENT"

            Return dTbl
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
End Module
