' Wraps NLog behind a one-method-per-level logging interface in which message text is built
' lazily. Each call becomes a LogMessageGenerator closure. When NLog invokes it, the closure adds
' an optional caller-supplied prefix and, if an argument callback was given, resolves the
' arguments and applies String.Format. The base class owns this deferral and the recovery from
' failures inside it, and reports those failures through the same instance's Warn, Error or Fatal
' according to a process-wide setting. The concrete class passes each call's level through a
' shared translation table before picking the NLog method, and writes a session-start line the
' first time the type is used.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports NLog


''' <summary>
''' Arguments come from a callback, so their values are computed only when the message is rendered;
''' only Warn and the levels above it have exception-taking overloads.
''' </summary>
Public Interface ILogService
	Sub Trace(message As String, Optional f_arg As Func(Of Object()) = Nothing)
	Sub Debug(message As String, Optional f_arg As Func(Of Object()) = Nothing)
	Sub Info(message As String, Optional f_arg As Func(Of Object()) = Nothing)
	Sub Warn(message As String, Optional f_arg As Func(Of Object()) = Nothing)
	Sub Warn(ex As Exception, message As String, Optional f_arg As Func(Of Object()) = Nothing)
	Sub [Error](ex As Exception, message As String, Optional f_arg As Func(Of Object()) = Nothing)
	Sub [Fatal](ex As Exception, message As String, Optional f_arg As Func(Of Object()) = Nothing)
End Interface

Public MustInherit Class LogServiceBase
	Implements ILogService
	''' <summary>
	''' Set by LogService's shared constructor and read when the session-start line is written.
	''' </summary>
	Protected Shared _StartTime As DateTime

	''' <summary>
	''' Stored as a Byte; a value outside these four members makes HandleLoggingException report
	''' nothing and never throw.
	''' </summary>
	Public Enum LogErrorsWhileLogging As Byte
		DoNotLogLoggingErrors = 1
		LogLoggingErrorsAsWarnings = 3
		LogLoggingErrorsAsErrors = 4
		ThrowLoggingErrors = 5
	End Enum

	''' <summary>
	''' Shared by every instance and every thread, so changing it changes error handling for all
	''' loggers at once.
	''' </summary>
	Public Shared HandleLoggingExceptions As LogErrorsWhileLogging = LogErrorsWhileLogging.LogLoggingErrorsAsWarnings

	''' <summary>
	''' ThreadStatic, so each thread starts with False, and a report running on one thread does not
	''' silence failures on another.
	''' </summary>
	<ThreadStatic> Private Shared _ReportingLoggingError As Boolean

	Public Delegate Function PrefixCallback() As String
	''' <summary>
	''' May be Nothing; it is called for every rendered message and every reported logging error.
	''' </summary>
	Private _PrefixCallback As PrefixCallback

	Protected Sub New(messagePrefixCallback As PrefixCallback)

		_PrefixCallback = messagePrefixCallback
	End Sub

	''' <summary>
	''' With no argument callback, only the prefix is applied. Otherwise the closure applies the
	''' prefix, resolves the arguments and formats the text, all at render time, so an expensive or
	''' failing callback costs nothing unless NLog renders the message. Each step falls back to less
	''' complete text rather than failing the log call.
	''' </summary>
	Protected Function Defer(message As String, f_arg As Func(Of Object())) As LogMessageGenerator
		Dim result As LogMessageGenerator

		If f_arg Is Nothing Then
			Result = Function() AddPrefix(message)
		Else
			Try
				Result = Function() TryFormat(AddPrefix(message), TryResolveArgs(f_arg))
			Catch ex As Exception
				HandleLoggingException(ex, "while deferring message") : Result = Function() AddPrefix(message)
			End Try
		End If

		Return Result
	End Function


	''' <summary>
	''' Because the prefix is already part of formatString, braces in the prefix are read as
	''' placeholders too. On failure the unformatted text is returned: "{0} of {1}" with a
	''' one-element array throws FormatException, which is reported, and "{0} of {1}" is logged.
	''' </summary>
	Protected Function TryFormat(formatString As String, f_arg() As Object) As String
		Dim Result As String

		Try
			Result = String.Format(formatString, f_arg)
		Catch ex As Exception
			HandleLoggingException(ex, "while formatting message") : Result = formatString
		End Try

		Return Result
	End Function


	Protected Function AddPrefix(message As String) As String
		Dim Result As String

		' In VB a Nothing string compares equal to "", so a callback returning Nothing also leaves
		' the message unprefixed; a prefix "Svc" turns "started" into "Svc|started".
		Dim prefix As String = If(_PrefixCallback Is Nothing, "", _PrefixCallback())

		' If we get nothing back don't prepend the pipe character
		If prefix = "" Then
			Result = message
		Else
			Result = prefix & "|" & message
		End If

		Return Result
	End Function


	''' <summary>
	''' An empty array on failure makes any placeholder fail again in TryFormat. One bad callback
	''' can therefore produce two reported errors and log the raw format string, while text without
	''' placeholders still formats normally.
	''' </summary>
	Protected Function TryResolveArgs(f_arg As Func(Of Object())) As Object()
		Dim Result As Object()

		Try
			Result = f_arg()
		Catch ex As Exception
			HandleLoggingException(ex, "while trying to resolve Format arguments") : Result = New Object() {}
		End Try

		Return Result
	End Function


	''' <summary>
	''' Raised only under ThrowLoggingErrors; it carries the prefixed context text, with the
	''' original failure as InnerException.
	''' </summary>
	Public Class LoggingServiceException
		Inherits Exception
		Public Sub New(message As String, innerException As Exception)
			MyBase.New(message, innerException)
		End Sub
	End Class

	''' <summary>
	''' The report text is the prefix, then "|Logger: ", then the context, so with no prefix it
	''' begins with "|Logger:". Any exception from the report itself is swallowed. A failure that
	''' occurs while a report is already running on this thread returns at the first line, so it is
	''' neither reported nor thrown.
	''' </summary>
	Protected Sub HandleLoggingException(exceptionThrownWhileLogging As Exception, message As String)
		If LogServiceBase.HandleLoggingExceptions = LogErrorsWhileLogging.DoNotLogLoggingErrors OrElse _ReportingLoggingError Then Return

		' Copied once, so the Select and the final throw use the same mode even if the shared
		' setting changes between them.
		Dim hfle As LogErrorsWhileLogging = LogServiceBase.HandleLoggingExceptions
		Try
			Dim s As String = If(_PrefixCallback Is Nothing, "", _PrefixCallback()) & "|Logger: " & message

			' A per-thread flag is set while the error is reported. A failure inside the
			' Warn, Error or Fatal below then returns at the first line instead of recursing,
			' and the Finally clears the flag.
			_ReportingLoggingError = True

			Select Case hfle
				Case LogErrorsWhileLogging.LogLoggingErrorsAsWarnings
					Warn(exceptionThrownWhileLogging, s)
				Case LogErrorsWhileLogging.LogLoggingErrorsAsErrors
					[Error](exceptionThrownWhileLogging, s)
				Case LogErrorsWhileLogging.ThrowLoggingErrors
					[Fatal](exceptionThrownWhileLogging, s)
			End Select
		Catch
		Finally
			_ReportingLoggingError = False
		End Try
		' This runs after the flag is cleared, so under ThrowLoggingErrors the error is
		' first written as Fatal and then raised to the caller.
		If hfle = LogErrorsWhileLogging.ThrowLoggingErrors Then Throw New LoggingServiceException(AddPrefix(message), exceptionThrownWhileLogging)
	End Sub

	Public MustOverride Sub Trace(message As String, Optional f_arg As Func(Of Object()) = Nothing) Implements ILogService.Trace
	Public MustOverride Sub Debug(message As String, Optional f_arg As Func(Of Object()) = Nothing) Implements ILogService.Debug
	Public MustOverride Sub Info(message As String, Optional f_arg As Func(Of Object()) = Nothing) Implements ILogService.Info
	Public MustOverride Sub Warn(message As String, Optional f_arg As Func(Of Object()) = Nothing) Implements ILogService.Warn
	Public MustOverride Sub Warn(ex As Exception, message As String, Optional f_arg As Func(Of Object()) = Nothing) Implements ILogService.Warn
	Public MustOverride Sub [Error](ex As Exception, message As String, Optional f_arg As Func(Of Object()) = Nothing) Implements ILogService.[Error]
	Public MustOverride Sub [Fatal](ex As Exception, message As String, Optional f_arg As Func(Of Object()) = Nothing) Implements ILogService.[Fatal]
End Class


Public NotInheritable Class LogService
	Inherits LogServiceBase

	''' <summary>
	''' Built on the first read of KnownLevels and kept for the life of the process.
	''' </summary>
	Private Shared _OrderedLevels As List(Of LogLevel)

	''' <summary>
	''' Returns NLog's levels sorted ascending by Ordinal.
	''' </summary>
	Public Shared ReadOnly Property KnownLevels As IEnumerable(Of LogLevel)
		Get
			If _OrderedLevels Is Nothing Then
				_OrderedLevels = LogLevel.AllLevels.ToList()
				_OrderedLevels.Sort(Function(x, y) x.Ordinal.CompareTo(y.Ordinal))
			End If
			Return _OrderedLevels
		End Get
	End Property

	Private _Logger As Logger

	''' <summary>
	''' Maps every level whose ordinal is at least minSourceLevel's and below outSourceLevel's to
	''' outSourceLevel. With NLog's ordinals, BumpTo(Debug, Warn) sends Debug and Info to Warn and
	''' leaves Trace alone. New entries overwrite earlier ones for the same level and are not
	''' chained. If outSourceLevel is not above minSourceLevel, nothing changes.
	''' </summary>
	Public Shared Sub BumpTo(minSourceLevel As LogLevel, outSourceLevel As LogLevel)
		For Each level In LogService.KnownLevels
			If level.Ordinal >= minSourceLevel.Ordinal AndAlso level.Ordinal < outSourceLevel.Ordinal Then _LogLevelTranslations(level.Ordinal) = outSourceLevel
		Next
	End Sub

	''' <summary>
	''' Makes every level map to itself again, for all LogService instances.
	''' </summary>
	Public Shared Sub ClearBumps()
		_LogLevelTranslations.Clear()
	End Sub

	''' <summary>
	''' Writes through a class logger rather than an instance's logger, so no prefix or translation
	''' is applied.
	''' </summary>
	Public Shared Sub EndSession()
		Dim endTime As DateTime = DateTime.Now

		Dim currentModuleLogger As Logger = LogManager.GetCurrentClassLogger()
		currentModuleLogger.Info("Logging Session finished at {0}", endTime.ToLongDateString())
	End Sub

	Private Shared Sub StartSession()
		Dim currentModuleLogger As Logger = LogManager.GetCurrentClassLogger()
		currentModuleLogger.Info("Logging Session started at {0}", _StartTime.ToLongDateString())
	End Sub

	''' <summary>
	''' LogManager.Flush flushes every NLog target, not only this instance's logger.
	''' </summary>
	Public Sub Flush()
		LogManager.Flush()
	End Sub

	''' <summary>
	''' Runs once, before the first use of LogService, so the session-start line is written when the
	''' type is first used, not when the process starts.
	''' </summary>
	Shared Sub New()
		_StartTime = DateTime.Now

		StartSession()
	End Sub

	Public Sub New(logger As Logger)
		Me.New(logger, Nothing)
	End Sub

	''' <summary>
	''' prefixCB may be Nothing, which gives unprefixed messages.
	''' </summary>
	Public Sub New(logger As Logger, prefixCB As PrefixCallback)
		MyBase.New(prefixCB)
		_Logger = logger
	End Sub

	''' <summary>
	''' Keyed by the source level's ordinal and shared by all instances, so bumps apply
	''' process-wide.
	''' </summary>
	Private Shared _LogLevelTranslations As New Dictionary(Of Integer, LogLevel)

	Private Shared Function Translate(thisLevel As LogLevel) As LogLevel
		If _LogLevelTranslations.ContainsKey(thisLevel.Ordinal) Then
			Return _LogLevelTranslations(thisLevel.Ordinal)
		Else
			Return thisLevel
		End If
	End Function

	''' <summary>
	''' The translated level picks the NLog method, and only Trace, Debug, Info and Warn are written
	''' here; a level translated to anything else returns without writing.
	''' </summary>
	Private Sub TranslateToDestinationLog(level As LogLevel, message As String, f_arg As Func(Of Object()))
		Select Case Translate(level).Ordinal
			Case LogLevel.Trace.Ordinal : Me._Logger.Trace(Defer(message, f_arg))
			Case LogLevel.Debug.Ordinal : Me._Logger.Debug(Defer(message, f_arg))
			Case LogLevel.Info.Ordinal : Me._Logger.Info(Defer(message, f_arg))
			Case LogLevel.Warn.Ordinal : Me._Logger.Warn(Defer(message, f_arg))
			Case Else
				Return
		End Select
	End Sub

	''' <summary>
	''' Exception calls enter at Warn or above and translation only raises levels, so they are
	''' written at Warn, Error or Fatal; a translation to any other level writes nothing.
	''' </summary>
	Private Sub TranslateToDestinationLog(level As LogLevel, ex As Exception, message As String, f_arg As Func(Of Object()))
		Select Case Translate(level).Ordinal
			Case LogLevel.Warn.Ordinal : Me._Logger.Warn(ex, Defer(message, f_arg))
			Case LogLevel.Error.Ordinal : Me._Logger.[Error](ex, Defer(message, f_arg))
			Case LogLevel.Fatal.Ordinal : Me._Logger.[Fatal](ex, Defer(message, f_arg))
			Case Else
				Return
		End Select
	End Sub

	''' <summary>
	''' Each public level method only names its source level; the translation table decides which
	''' NLog level is written.
	''' </summary>
	Public Overrides Sub Trace(message As String, Optional f_arg As Func(Of Object()) = Nothing)
		TranslateToDestinationLog(LogLevel.Trace, message, f_arg)
	End Sub

	Public Overrides Sub Debug(message As String, Optional f_arg As Func(Of Object()) = Nothing)
		TranslateToDestinationLog(LogLevel.Debug, message, f_arg)
	End Sub

	Public Overrides Sub Info(message As String, Optional f_arg As Func(Of Object()) = Nothing)
		TranslateToDestinationLog(LogLevel.Info, message, f_arg)
	End Sub

	Public Overrides Sub Warn(message As String, Optional f_arg As Func(Of Object()) = Nothing)
		TranslateToDestinationLog(LogLevel.Warn, message, f_arg)
	End Sub

	Public Overrides Sub Warn(ex As Exception, message As String, Optional f_arg As Func(Of Object()) = Nothing)
		TranslateToDestinationLog(LogLevel.Warn, ex, message, f_arg)
	End Sub

	Public Overrides Sub [Error](ex As Exception, message As String, Optional f_arg As Func(Of Object()) = Nothing)
		TranslateToDestinationLog(LogLevel.[Error], ex, message, f_arg)
	End Sub

	Public Overrides Sub [Fatal](ex As Exception, message As String, Optional f_arg As Func(Of Object()) = Nothing)
		TranslateToDestinationLog(LogLevel.[Fatal], ex, message, f_arg)
	End Sub
End Class
