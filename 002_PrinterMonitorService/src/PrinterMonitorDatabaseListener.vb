Option Explicit On 
Option Strict On
Imports System.Data.SqlClient


''' <summary>
''' Listener that records each printer change by calling a stored procedure. The CommandLine
''' property supplies the connection string. The connection is reopened for each event and closed
''' again afterwards.
''' </summary>
Public Class PrinterMonitorDatabaseListener
Inherits PrinterMonitorListenerBase


#Region " Private Constants "

	''' <summary>
	''' Executed with CommandType.StoredProcedure, so this must be the procedure's exact name in the
	''' target database.
	''' </summary>
	Private Const PrinterChangedStoredProcName As String = "OnPrinterInformationChanged"
	''' <summary>
	''' These sizes cap how many characters are sent for each parameter. For example, a
	''' 300-character printer name arrives at the procedure as its first 220 characters.
	''' </summary>
	Private Const FIELDSIZE_PRINTERNAME As Integer = 220
	Private Const FIELDSIZE_LOCATION As Integer = 1024
	Private Const FIELDSIZE_COMMENT As Integer = 1024

#End Region

#Region " Private Members "

	Private _ConnectionString As String
	Private _DBConn As SqlConnection

#End Region

#Region " DRIVER OVERRIDES "

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Public interface for configuration for derived listeners
	''' </summary>
	''' <value>A connection string to MSSQL Server in the following format:</value>
	''' <remarks>
	'''    server=dbserver;database=printmon;uid=username;pwd=password
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides WriteOnly Property CommandLine() As String
		Set(ByVal Value As String)
			If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("CommandLine()", Me.GetType.ToString)

			' Opening here only checks the connection string early. A failure is just traced. If a
			' connection object was created but could not open, each event retries it through the
			' Closed check.
			Me._ConnectionString = Value
			Try
				' Open the connection
				Me._DBConn = New SqlConnection(Me._ConnectionString)
				Me._DBConn.Open()
				If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("Connected to " & Me._DBConn.Database.ToString, Me.GetType.ToString)

			Catch ex As Exception
				Trace.WriteLine(ex.Message)
			End Try
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Logging of PRINTERMANAGER_EVENTS to SQLExpress database using stored procedure 
	''' </summary>
	''' <remarks>
	''' Invoke DB OnPrinterInformationChanged Stored Procedure which solves the complexity of
	''' determining IF entry exists and whether or not to issue INSERT and/or UPDATE command
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Sub OnPrinterInformationChanged( _
	ByVal PrinterName As String, _
	ByVal Location As String, _
	ByVal Comment As String, _
	ByVal JobCount As Integer, _
	ByVal IsReady As Boolean, _
  ByVal IsDoorOpen As Boolean, _
	ByVal IsInError As Boolean, _
	ByVal IsInitialising As Boolean, _
	ByVal IsAwaitingManualFeed As Boolean, _
	ByVal IsOutOfToner As Boolean, _
	ByVal IsUnavailable As Boolean, _
	ByVal IsOffline As Boolean, _
	ByVal IsOutOfMemory As Boolean, _
	ByVal IsOutputBinFull As Boolean, _
	ByVal IsPaperJammed As Boolean, _
	ByVal IsOutOfPaper As Boolean, _
	ByVal IsPaused As Boolean, _
	ByVal IsDeletingJob As Boolean, _
	ByVal IsInPowerSave As Boolean, _
	ByVal IsPrinting As Boolean, _
	ByVal IsWaitingOnUserIntervention As Boolean, _
	ByVal IsWarmingUp As Boolean, _
	ByVal ServerName As String, _
	ByVal ShareName As String, _
	ByVal PortName As String, _
	ByVal DriverName As String, _
	ByVal SeperatorFilename As String, _
	ByVal PrintProcessor As String, _
	ByVal DefaultDataType As String, _
	ByVal Parameters As String _
)
		If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnPrinterInformationChanged" & " at " & Date.Now.TimeOfDay.ToString, Me.GetType.ToString)

		'= NOTE =====================================================================================================================
		' Ensure database is fully enabled/disabled
		'============================================================================================================================
		If Me._DBConn.State = ConnectionState.Closed Then Me._DBConn.Open()

		'= NOTE =====================================================================================================================
		' If ServerName is set to blank, then safeguard against logging a printer per server on different servers
		' and resulting in reporting a total mess
		' Simply use the machine name of where printer monitoring service is running
		'============================================================================================================================
		If ServerName = "" Then
			' WorkstationId is the Workstation ID value from the connection string, or the local
			' computer name if that is not set. A ServerName of Nothing also compares equal to ""
			' in VB, so it is replaced too.
			ServerName = Me._DBConn.WorkstationId
		End If

		'= NOTE =====================================================================================================================
		' Create a SQL Command object which will execute a SP from the DB instance
		'============================================================================================================================
		Dim objDBcmd As SqlCommand
		Try
			objDBcmd = Me._DBConn.CreateCommand
		Catch ex As Exception
			Trace.WriteLine(ex.Message, Me.GetType.ToString)
			' Closing here leaves the connection Closed, so the next event reopens it. This event
			' is dropped without being logged.
			Me._DBConn.Close()
			Exit Sub
		End Try

		objDBcmd.CommandText = PrinterChangedStoredProcName
		With objDBcmd
			.CommandType = CommandType.StoredProcedure

			'= NOTE =====================================================================================================================
			' Marshal the calling parameters required...
			'============================================================================================================================
			.Parameters.Add("@PrinterName", SqlDbType.VarChar, FIELDSIZE_PRINTERNAME).Value = PrinterName
			' Location and Comment share the same 1024-character cap.
			.Parameters.Add("@Location", SqlDbType.VarChar, FIELDSIZE_LOCATION).Value = Location
			.Parameters.Add("@Comment", SqlDbType.VarChar, FIELDSIZE_COMMENT).Value = Comment

			'= NOTE =====================================================================================================================
			' Marshal the remaining DB parameters which are being set
			'	JobCount, Status, ServerName, Monitor values
			'============================================================================================================================
			.Parameters.AddWithValue("@JobCount", JobCount)
			' AddWithValue infers the SQL type from the .NET type: Boolean becomes bit, Integer
			' becomes int, and String becomes nvarchar sized to the value. Parameters are matched
			' by name, so every name must match the stored procedure's parameter exactly. Their
			' order does not matter.
			.Parameters.AddWithValue("@IsReady", IsReady)
      .Parameters.AddWithValue("@IsDoorOpen", IsDoorOpen)
			.Parameters.AddWithValue("@IsInError", IsInError)
			.Parameters.AddWithValue("@IsInitialising", IsInitialising)
			.Parameters.AddWithValue("@IsAwaitingManualFeed", IsAwaitingManualFeed)
			.Parameters.AddWithValue("@IsOutOfToner", IsOutOfToner)
			.Parameters.AddWithValue("@IsUnavailable", IsUnavailable)
			.Parameters.AddWithValue("@IsOffline", IsOffline)
			.Parameters.AddWithValue("@IsOutOfMemory", IsOutOfMemory)
			.Parameters.AddWithValue("@IsOutputBinFull", IsOutputBinFull)
			.Parameters.AddWithValue("@IsPaperJammed", IsPaperJammed)
			.Parameters.AddWithValue("@IsOutOfPaper", IsOutOfPaper)
			.Parameters.AddWithValue("@IsPaused", IsPaused)
			.Parameters.AddWithValue("@IsDeletingJob", IsDeletingJob)
			.Parameters.AddWithValue("@IsInPowerSave", IsInPowerSave)
			.Parameters.AddWithValue("@IsPrinting", IsPrinting)
			.Parameters.AddWithValue("@IsWaitingOnUserIntervention", IsWaitingOnUserIntervention)
			.Parameters.AddWithValue("@IsWarmingUp", IsWarmingUp)
			.Parameters.AddWithValue("@ServerName", ServerName)
			.Parameters.AddWithValue("@ShareName", ShareName)
			.Parameters.AddWithValue("@PortName", PortName)
			.Parameters.AddWithValue("@DriverName", DriverName)
			.Parameters.AddWithValue("@SeperatorFilename", SeperatorFilename)
			.Parameters.AddWithValue("@PrintProcessor", PrintProcessor)
			.Parameters.AddWithValue("@DefaultDataType", DefaultDataType)
			.Parameters.AddWithValue("@Parameters", Parameters)
		End With

		'= NOTE =====================================================================================================================
		' EXECUTE THE STORED PROC...
		' followed by FINALLY CLOSE the DB Connection to release it back into the Pool
		'============================================================================================================================
		Try
			objDBcmd.ExecuteNonQuery()

		Catch ex As SqlException
			' Only SqlException is handled. Any other exception still runs the Finally close and
			' then propagates to the caller.
			Trace.WriteLine(ex.Message)

			If PrinterMonitoringService.ApplicationTracing.TraceWarning Then
				Dim objError As SqlError
				For Each objError In ex.Errors
					' The procedure name is used as the trace category, so each message is grouped
					' under the procedure that raised it.
					Trace.WriteLine(objError.Message, objError.Procedure.ToString)
				Next
			End If

			'= NOTE =========================================================================================================================
			' When we get a SQLException dump the stored procedure parameters into trace pipe so we know what failed
			'================================================================================================================================
			If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
				Dim objParameter As SqlParameter
				For Each objParameter In objDBcmd.Parameters
					' For the three VarChar parameters Size shows the declared cap. For the rest
					' it shows the size inferred from the value.
					Trace.WriteLine(objParameter.ParameterName & "=" & Convert.ToString(objParameter.Value) & "(" & objParameter.Size & ")")
				Next
			End If

		Finally
			'= NOTE =========================================================================================================================
			' No matter what happens when an exception is caught FINALLY CLOSE the connection to release it back to the pool
			'================================================================================================================================
			Me._DBConn.Close()
		End Try
		objDBcmd = Nothing
	End Sub

	''' <summary>
	''' Traces the creation of the database listener
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Sub New()
		MyBase.New()
		' Only traced at verbose level. Nothing is connected until CommandLine is set.
		If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("New ", Me.GetType.ToString)

	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Trace the event that printer service has stopped and ensure DB Connection object is closed
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Sub OnStopService()
		If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnStopService", Me.GetType.ToString)

		If Not IsNothing(Me._DBConn) Then
			' Each event closes the connection when it finishes. It can still be open here only if
			' configuration opened it and no event has run since.
			If Me._DBConn.State = ConnectionState.Open Then Me._DBConn.Close()
		End If
	End Sub

#End Region

End Class
