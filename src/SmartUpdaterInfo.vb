' Describes the running program to the external SmartUpdater tool and applies the database upgrade
' scripts it leaves behind. OpenSmartUpdater stops any running SmartUpdater processes and starts
' it again with a command line built from the shared instance's name, version, build and
' executable path. CreateSmartUpdaterTableToDB makes the AcSmartUpdater table, which records each
' script and its run state. RunUpdateScript reads that table, runs the pending script files found
' beside the executable batch by batch, and writes back success or failure for each row. These
' shared routines show their errors in message boxes instead of throwing them.
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports SmartAccLibrary.SmartAcc

Public Class SmartUpdaterInfo
    Private Shared FInstance As SmartUpdaterInfo
    ''' <summary>
    ''' Set to the executable's full path when the instance is created, and RunUpdateScript looks
    ''' for script files in its folder.
    ''' </summary>
    Private FProgramPath As String
    Public Const SmartUpdaterPath As String = "C:\SmartUpdater\SmartUpdater.exe"
    Public Const DEBUG_SmartUpdaterPath As String = "E:\Working Directory\SmartUpdater\SmartUpdater\bin\Debug\SmartUpdater.exe"
    Public Const ParamProgramName As String = "ProgramName"
    Public Const ParamProgramVersion As String = "ProgramVersion"
    Public Const ParamProgramBuildNo As String = "ProgramBuild"
    Public Const ParamProgramPath As String = "ProgramPath"
    Public Const ProductName As String = "SmartIMS Socket"
    Public Const ProductVersion As String = "2012.1"
    Public Const ProductBuild As String = "0000"

    Public ReadOnly Property ProgramName() As String
        Get
            Return "SmartIMSSocket"
        End Get
    End Property
    Public ReadOnly Property ProgramVersion() As String
        Get
            ' The version comes from the ProductVersion constant, but the build number returned is
            ' its own literal, not ProductBuild.
            Return ProductVersion
        End Get
    End Property
    Public ReadOnly Property ProgramBuildNo() As String
        Get
            Return "0001"
        End Get
    End Property
    Public Property ProgramPath() As String
        Get
            Return FProgramPath
        End Get
        Set(ByVal Value As String)
            FProgramPath = Value
        End Set
    End Property
    Protected Sub New()
        ProgramPath = System.Windows.Forms.Application.ExecutablePath
    End Sub
    Public Shared Function Instance() As SmartUpdaterInfo
        If FInstance Is Nothing Then
            FInstance = New SmartUpdaterInfo()
        End If
        Instance = FInstance
    End Function
    Public Function getProgramCommand() As String
        ' With the values above this gives
        ' "ProgramName=SmartIMSSocket;ProgramVersion=<ProductVersion>;ProgramBuild=0001;ProgramPath=<executable
        ' path>". The keys come from the Param constants.
        getProgramCommand = String.Format("{0}={1};{2}={3};{4}={5};{6}={7}", _
                                          ParamProgramName, ProgramName, _
                                          ParamProgramVersion, ProgramVersion, _
                                          ParamProgramBuildNo, ProgramBuildNo, _
                                          ParamProgramPath, ProgramPath)
    End Function
    Public Shared Sub KillSmartUpdater()
        ' Matches processes by name without the extension. WaitForExit holds until each one has
        ' ended, so OpenSmartUpdater does not start the new copy while an old one is still
        ' running.
        For Each p As Process In Process.GetProcessesByName("SmartUpdater")
            p.Kill()
            p.WaitForExit()
        Next
    End Sub
    Public Shared Sub OpenSmartUpdater()
        Try
            KillSmartUpdater()
            ' Always starts SmartUpdaterPath, never DEBUG_SmartUpdaterPath. Any exception from the
            ' kill or the start reaches the message box below.
            Process.Start(SmartUpdaterPath, Instance.getProgramCommand())

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message, "SmartUpdater.exe Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Shared Sub CreateSmartUpdaterTableToDB()
        Dim m As New SmartAccErrMsgList
        Try

            Dim DBSQLString As System.Text.StringBuilder = New System.Text.StringBuilder
            ' The whole statement is guarded by an existence check on dbo.sysobjects, so calling
            ' this again on a database that already has the table does nothing.
            DBSQLString.AppendLine("IF not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[AcSmartUpdater]') and OBJECTPROPERTY(id, N'IsUserTable') = 1)")
            DBSQLString.AppendLine("BEGIN")
            DBSQLString.AppendLine("CREATE TABLE [dbo].[AcSmartUpdater](")
            DBSQLString.AppendLine("[ProductName] [nvarchar](50) NOT NULL,")
            DBSQLString.AppendLine("[ProductVersion] [nvarchar](20) NOT NULL,")
            DBSQLString.AppendLine("[ProductBuild] [nvarchar](10) NOT NULL,")
            DBSQLString.AppendLine("[ScriptSeq] [int] NOT NULL DEFAULT ((1)),")
            DBSQLString.AppendLine("[ScriptFileName] [nvarchar](50) NOT NULL,")
            ' New rows start with IsScriptRun 'N', ScriptRunCount 0 and no error, which is exactly
            ' what RunUpdateScript selects.
            DBSQLString.AppendLine("[IsScriptRun] [nvarchar](1) NOT NULL DEFAULT (N'N'),")
            DBSQLString.AppendLine("[ScriptRunCount] [int] NOT NULL DEFAULT ((0)),")
            DBSQLString.AppendLine("[IsScriptRunHasError] [nvarchar](1) NOT NULL DEFAULT (N'N'),")
            DBSQLString.AppendLine("[ScriptRunDate] [datetime] NULL,")
            DBSQLString.AppendLine("[ErrorLog] [nvarchar](4000) NULL,")
            ' The key is product, version, build and script sequence, so each script of a release
            ' has its own row.
            DBSQLString.AppendLine("CONSTRAINT [PK_AcSmartUpdater] PRIMARY KEY CLUSTERED")
            DBSQLString.AppendLine("(")
            DBSQLString.AppendLine("[ProductName] ASC,")
            DBSQLString.AppendLine("[ProductVersion] ASC,")
            DBSQLString.AppendLine("[ProductBuild] ASC,")
            DBSQLString.AppendLine("[ScriptSeq] ASC")
            DBSQLString.AppendLine(")")
            DBSQLString.AppendLine(") ON [PRIMARY]")
            DBSQLString.AppendLine("END")

            Dim mSmartCommand As New SmartCommand(DBSQLString.ToString)
            ' Errors reported into m are thrown, so they reach the message box as well.
            mSmartCommand.ExecuteNonQueryCommand(m)
            If m.Count > 0 Then Throw New Exception(m.Text)

        Catch ex As Exception
            ' {0} is vbCrLf, which puts a blank line between the title text and the full exception
            ' text.
            MessageBox.Show(String.Format("Failed to execute CreateSmartUpdaterTableToDB.{0}{0}{1}", vbCrLf, ex), "Error on CreateSmartUpdaterTableToDB", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Public Shared Sub RegisterScript()
    End Sub
    Public Shared Sub RunUpdateScript()
        Dim err As New SmartAccErrMsgList
        Dim dt As DataTable
        Dim sc As SmartCommand
        Try
            ' Picks rows not yet run successfully whose run count is 0 to 3, in ScriptSeq order.
            ' Each failure adds one to the count, so a failing script is tried at most four times.
            sc = New SmartCommand("Select ProductName, ProductVersion, ProductBuild, ScriptSeq, ScriptFileName From AcSmartUpdater Where IsScriptRun = 'N' and ScriptRunCount <=3 ORDER BY ScriptSeq")
            dt = sc.ExecuteDataTable(err)
            If err.Count > 0 Then Throw New Exception(err.Text)
            For Each dr As DataRow In dt.Rows
                ' Script files are looked up in the executable's folder. A row whose file is
                ' absent is left untouched, so it is selected again on every call.
                Dim PathOfScriptFile As String = Path.GetDirectoryName(Instance.ProgramPath) & "\" & dr("ScriptFileName").ToString
                If File.Exists(PathOfScriptFile) Then
                    ' Splits wherever a line starts with GO in any case, so "A\r\nGO\r\nB" becomes
                    ' "A\r\n" and "\r\nB", and each part is sent as its own batch.
                    Dim r As New Regex("^GO", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                    Dim bat_query As String() = r.Split(File.ReadAllText(PathOfScriptFile))
                    ' msg collects errors for this script only, so one failing script does not
                    ' mark the next one as failed.
                    Dim msg As New SmartAccErrMsgList
                    For Each sql As String In bat_query
                        ' A script that begins or ends with GO leaves an empty batch, which is skipped.
                        If sql.Trim = String.Empty Then Continue For
                        sc.SQL = sql
                        Try
                            sc.ExecuteNonQueryCommand(msg)
                        Catch ex As Exception
                            ' A thrown exception skips the remaining batches of this script and is
                            ' recorded in msg, so the script counts as failed.
                            msg.Add(ex.Message)
                            Exit For
                        End Try
                    Next
                    ' Success sets IsScriptRun to 'Y', which removes the row from later
                    ' selections. Failure leaves it at 'N', adds one to the count and stores
                    ' msg.Text in ErrorLog.
                    If msg.Count = 0 Then
                        sc.SQL = "UPDATE AcSmartUpdater SET IsScriptRun = @IsScriptRun#s, ScriptRunCount = ScriptRunCount + 1, IsScriptRunHasError = @IsScriptRunHasError#s, ScriptRunDate=GetDate() WHERE ProductName = @ProductName#s AND ProductVersion = @ProductVersion#s AND ProductBuild = @ProductBuild#s AND ScriptSeq = @ScriptSeq#s "
                        sc.SetParameter("IsScriptRun", "Y")
                        sc.SetParameter("IsScriptRunHasError", "N")
                        sc.SetParameter("ProductName", dr("ProductName").ToString)
                        sc.SetParameter("ProductVersion", dr("ProductVersion").ToString)
                        sc.SetParameter("ProductBuild", dr("ProductBuild").ToString)
                        sc.SetParameter("ScriptSeq", dr("ScriptSeq").ToString)
                        sc.ExecuteNonQueryCommand(msg)
                    Else
                        sc.SQL = "UPDATE AcSmartUpdater SET ScriptRunCount = ScriptRunCount + 1, IsScriptRunHasError = @IsScriptRunHasError#s, ErrorLog = @ErrorLog#s, ScriptRunDate=GetDate() WHERE ProductName = @ProductName#s AND ProductVersion = @ProductVersion#s AND ProductBuild = @ProductBuild#s AND ScriptSeq = @ScriptSeq#s "
                        sc.SetParameter("IsScriptRunHasError", "Y")
                        sc.SetParameter("ErrorLog", msg.Text)
                        sc.SetParameter("ProductName", dr("ProductName").ToString)
                        sc.SetParameter("ProductVersion", dr("ProductVersion").ToString)
                        sc.SetParameter("ProductBuild", dr("ProductBuild").ToString)
                        sc.SetParameter("ScriptSeq", dr("ScriptSeq").ToString)
                        sc.ExecuteNonQueryCommand(msg)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Catches failures of the first query and anything outside the per-batch handler, such
            ' as a failed file read, and stops processing the remaining rows.
            err.Add(ex.ToString)
            MessageBox.Show(err.Text, "Failed to execute RunUpdateScript", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
