' Runs work on background threads and reports each thread's outcome through events. Subclasses
' supply Worker and call Start with a state object. The state is kept in a table keyed by its
' Thread until Thread_Wrapper finishes. OnDone, OnError or OnCancelled are marshalled through
' Any_Form.Invoke when a form is set. A progress subclass adds OnProgress, whose handlers can ask
' for cancellation. The file also holds helpers that copy arguments into typed arrays, a URL
' builder that keeps query pairs either in a hashtable or in one appended string, and a double
' that is checked against bounds before it is stored.
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Threading

''' <summary>
''' Base for worker classes: a subclass implements Worker, builds a ThreadState (or a derived one),
''' and passes it to Start; Worker and the Raise_* methods find their own state through
''' Thread_State, which looks up the current thread.
''' </summary>
Public MustInherit Class ThreadManager
	Private Shared Log As Logger = New Logger()
	''' <summary>
	''' Thread_UID is the number Start assigned, so handlers can tell which started thread an event
	''' came from.
	''' </summary>
	Public Class BaseEvent
		Public Thread_UID As Integer
	End Class
	Public Event OnError(ByVal Sender As ThreadManager, ByVal e As OnErrorEventArgs)
	Public Class OnErrorEventArgs
		Inherits BaseEvent
		Public Exception As Exception
	End Class
	Public Event OnCancelled(ByVal Sender As ThreadManager, ByVal e As OnCancelledEventArgs)
	Public Class OnCancelledEventArgs
		Inherits BaseEvent
	End Class
	Public Event OnDone(ByVal Sender As ThreadManager, ByVal e As OnDoneEventArgs)
	Public Class OnDoneEventArgs
		Inherits BaseEvent
		Public Start_Time As DateTime
		Public End_Time As DateTime
		''' <summary>
		''' The span from the state's creation to the moment OnDone was built, e.g. created 10:00:00
		''' and finished 10:00:05 gives five seconds.
		''' </summary>
		Public Function Elapsed() As TimeSpan
			Return End_Time.Subtract(Start_Time)
		End Function
	End Class

	Public Class ThreadState
		Public UID As Integer
		Public Thread As Thread
		Public Thread_ID As Integer
		''' <summary>
		''' Set when the state object is constructed, not when the thread begins, so Elapsed also
		''' counts any delay before Start.
		''' </summary>
		Public Start_Time As DateTime = Now()
		Public Overrides Function ToString() As String
			Return StringUtils.Format("UID={}, Thread_ID={}", UID, Thread_ID)
		End Function
		''' <summary>
		''' The Raise_* methods call these factories, so a derived state can return derived argument
		''' types carrying extra data to handlers.
		''' </summary>
		Public Overridable Function CreateOnCancelledEventArgs() As OnCancelledEventArgs
			Return New OnCancelledEventArgs
		End Function
		Public Overridable Function CreateOnErrorEventArgs() As OnErrorEventArgs
			Return New OnErrorEventArgs
		End Function
		Public Overridable Function CreateOnDoneEventArgs() As OnDoneEventArgs
			Return New OnDoneEventArgs
		End Function
	End Class
	Public Any_Form As System.Windows.Forms.Form
	Private Last_UID As Integer = 0
	''' <summary>
	''' Keyed by the Thread object so a running worker can find its state through
	''' Thread.CurrentThread; Start adds the entry and Thread_Wrapper removes it.
	''' </summary>
	Private Thread_To_Request_State As Hashtable = New Hashtable
	''' <summary>
	''' Any shared object works as the monitor here; every lock in the class uses this one string.
	''' </summary>
	Private Req_Table_Lock_Target As String = "lock target" 'can be any reference type
	Protected MustOverride Sub Worker() 'defined in sub-class
	Private Delegate Sub Delegate_Raise_OnError(ByVal e As OnErrorEventArgs)
	Private Delegate Sub Delegate_Raise_OnCancelled(ByVal e As OnCancelledEventArgs)
	Private Delegate Sub Delegate_Raise_OnDone(ByVal e As OnDoneEventArgs)
	''' <summary>
	''' Counts threads that have left Worker but are not yet removed from the table. Example: three
	''' entries, one of them raising OnDone, gives pending 1, so Num_Active_Threads reports 2 inside
	''' that callback.
	''' </summary>
	Private Num_Req_Table_Deletes_Pending As Integer = 0
	Public ReadOnly Property Num_Active_Threads As Integer
		Get
			Return Thread_To_Request_State.Count - Num_Req_Table_Deletes_Pending
		End Get
	End Property

	''' <summary>
	''' Copies the states under the lock and aborts outside it, so finishing threads can still
	''' remove themselves while aborts are issued. The count includes every copied state, even one
	''' that ended in the meantime.
	''' </summary>
	Public Function Cancel_All() As Integer
		Dim Thread_State As ThreadState
		Dim Num_Cancelled As Integer = 0

		Dim Threads_To_Abort As ArrayList = New ArrayList
		SyncLock Req_Table_Lock_Target
			Threads_To_Abort.AddRange(Thread_To_Request_State.Values)
		End SyncLock

		For Each Thread_State In Threads_To_Abort
			Abort(Thread_State)
			Num_Cancelled += 1
		Next
		Return Num_Cancelled
	End Function

	''' <summary>
	''' Linear search by UID. The Found flag is needed because after a loop with no match
	''' Thread_State still holds the last element. A thread that has already been removed makes this
	''' throw.
	''' </summary>
	Public Sub Cancel(ByVal Thread_UID As Integer)
		Dim Thread_State As ThreadState = Nothing
		Dim Found As Boolean = False
		SyncLock Req_Table_Lock_Target
			For Each Thread_State In Thread_To_Request_State.Values
				If Thread_State.UID = Thread_UID Then
					Found = True
					Exit For
				End If
			Next
		End SyncLock

		If Found Then
			Abort(Thread_State)
		Else
			Throw New ApplicationException("unknown request UID '" & Thread_UID.ToString & "'")
		End If
	End Sub
	''' <summary>
	''' Holds the lock while enumerating so no thread can add or remove an entry mid-loop.
	''' </summary>
	Public Sub Log_Executing_Requests()
		SyncLock Req_Table_Lock_Target
			Log.Debug("Log_Executing_Requests:")
			If Thread_To_Request_State.Count = 0 Then
				Log.Debug("   + NONE!")
			Else
				For Each Thread_State As ThreadState In Thread_To_Request_State.Values
					Log.Debug("   {}", Thread_State)
				Next
			End If
		End SyncLock
	End Sub
	''' <summary>get thread state of current thread</summary>
	Protected Overridable Function Thread_State() As ThreadState
		Try
			' Hashtable's indexer returns Nothing for an unknown key rather than throwing, so a
			' thread not started through Start gets Nothing here.
			Return Thread_To_Request_State(Thread.CurrentThread)
		Catch ex As Exception
			Dim Msg As String = "unable to determine request state from thread " & Thread.CurrentThread.Name
			Log.Error(ex, Msg)
			Throw New ApplicationException(Msg, ex)
		End Try
	End Function

	''' <summary>
	''' The UID is taken under the lock, so concurrent calls get distinct, increasing numbers (1, 2,
	''' 3…).
	''' </summary>
	Protected Function Start(ByVal Thread_State As ThreadState) As Integer
		SyncLock Req_Table_Lock_Target
			Last_UID += 1
			Thread_State.UID = Last_UID
		End SyncLock
		Log.Info("Starting thread with UID {}", Thread_State.UID)

		Thread_State.Thread = New Thread(AddressOf Thread_Wrapper)

		' The entry must exist before Thread.Start, because Thread_Wrapper's first step looks its
		' state up by the current thread.
		SyncLock Req_Table_Lock_Target
			Thread_To_Request_State(Thread_State.Thread) = Thread_State
		End SyncLock
		Thread_State.Thread.Start()
		Return Thread_State.UID
	End Function

	Protected Function InvokeRequired() As Boolean
		' With no form set, events are raised directly on the worker thread.
		Return Not Any_Form Is Nothing AndAlso Any_Form.InvokeRequired
	End Function

	Protected Sub Abort(Thread_State As ThreadState)
		Try
			Log.Debug("aborting {}", Thread_State)
			' Thread.Abort raises ThreadAbortException inside the worker, which Thread_Wrapper
			' turns into OnCancelled; failures here are only logged, so Cancel_All keeps going.
			Thread_State.Thread.Abort()
		Catch ex As Exception
			Log.Error(ex, "error aborting thread")
		End Try
	End Sub

	''' <summary>
	''' Runs on the worker thread. Invoke blocks it until handlers on the form's thread return, and
	''' the catch keeps handler exceptions from reaching Thread_Wrapper.
	''' </summary>
	Protected Sub Raise_OnError(ByVal ex As Exception)
		'note: this tries to HIDE all exceptions (calls to RaiseEvent can throw many types of exceptions, including TargetInvocationException)
		Try
			Log.Error(ex, "exception thrown within thread worker")
			Dim e As OnErrorEventArgs = Thread_State.CreateOnErrorEventArgs()
			e.Thread_UID = Thread_State.UID
			e.Exception = ex
			If InvokeRequired() Then
				' AddressOf binds to the private Raise_OnError overload whose signature matches
				' the delegate, not to this method.
				Dim Dlgt As New Delegate_Raise_OnError(AddressOf Raise_OnError)
				Any_Form.Invoke(Dlgt, e)
			Else
				Raise_OnError(e)
			End If
		Catch ex2 As Exception
			Log.Error(ex2, "error during OnError event creation")
		End Try
	End Sub

	Protected Sub Raise_OnCancelled()
		Log.Debug("thread aborted")
		Try
			Dim e As OnCancelledEventArgs = Thread_State.CreateOnCancelledEventArgs
			e.Thread_UID = Thread_State.UID
			If InvokeRequired() Then
				Dim Dlgt As New Delegate_Raise_OnCancelled(AddressOf Raise_OnCancelled)
				Any_Form.Invoke(Dlgt, e)
			Else
				Raise_OnCancelled(e)
			End If
		Catch ex2 As Exception
			Log.Error(ex2, "error during OnCancelled event creation")
		End Try
	End Sub

	Protected Sub Raise_OnDone()
		Log.Debug("thread finished normally")
		Try
			' With the times set below, handlers can call Elapsed on the args.
			Dim e As OnDoneEventArgs = Thread_State.CreateOnDoneEventArgs
			e.Thread_UID = Thread_State.UID
			e.Start_Time = Thread_State.Start_Time
			e.End_Time = Now()
			If InvokeRequired() Then
				Dim Dlgt As New Delegate_Raise_OnDone(AddressOf Raise_OnDone)
				Any_Form.Invoke(Dlgt, e)
			Else
				Raise_OnDone(e)
			End If
		Catch ex2 As Exception
			Log.Error(ex2, "error during OnDone event creation")
		End Try
	End Sub

	''' <summary>
	''' Fixed order: record the OS thread id, run Worker, mark the delete pending, raise events,
	''' then remove the entry and clear the pending mark in one locked step.
	''' </summary>
	Private Sub Thread_Wrapper()
		Dim Cancelled As Boolean = False
		Thread_State.Thread_ID = AppDomain.GetCurrentThreadId()
		Log.Debug("thread startup successful; thread ID is {}", Thread_State.Thread_ID)
		Try
			Worker() 'worker code is defined in sub-class
			Thread_Delete_Pending() 'must do this BEFORE raising any events, so that the Num_Req_Table_Deletes_Pending is correct during call-backs
		Catch ex As ThreadAbortException
			'thread aborted
			Thread_Delete_Pending()
			Raise_OnCancelled()
			' Stops OnDone below; on the error path this flag stays False, so OnError is followed
			' by OnDone.
			Cancelled = True
			' Without ResetAbort the exception would be rethrown at the end of this catch and the
			' cleanup below would never run.
			Thread.ResetAbort()
		Catch ex2 As Exception
			'worker thew an exception
			Thread_Delete_Pending()
			Raise_OnError(ex2)
		End Try
		If Not Cancelled Then
			Raise_OnDone()
		End If
		'if an exception is thrown, "System.Threading.ThreadAbortException: Thread was being aborted." will be displayed to the user's console
		SyncLock Req_Table_Lock_Target
			Log.Debug("Removing from Thread_To_Request_State {}", Thread.CurrentThread.Name)
			' Removing the entry and decrementing together keeps Count minus pending unchanged for
			' this thread, so Num_Active_Threads does not dip twice.
			Thread_To_Request_State.Remove(Thread.CurrentThread)
			Num_Req_Table_Deletes_Pending += -1
		End SyncLock
	End Sub

	Private Sub Thread_Delete_Pending()
		SyncLock Req_Table_Lock_Target
			Num_Req_Table_Deletes_Pending += 1
		End SyncLock
	End Sub

	Private Sub Raise_OnError(ByVal e As OnErrorEventArgs)
		RaiseEvent OnError(Me, e)
	End Sub
	Private Sub Raise_OnCancelled(ByVal e As OnCancelledEventArgs)
		RaiseEvent OnCancelled(Me, e)
	End Sub
	Private Sub Raise_OnDone(ByVal e As OnDoneEventArgs)
		RaiseEvent OnDone(Me, e)
	End Sub
End Class
''' <summary>
''' Adds OnProgress, which a worker raises from its own thread; a handler can set Request_Cancel to
''' have the thread aborted.
''' </summary>
Public MustInherit Class ThreadManagerWithProgress
	Inherits ThreadManager

	Public Class OnProgressEventArgs
		Inherits BaseEvent
		Public Percent_Complete As Integer
		Public Request_Cancel As Boolean = False 'a progress handler may set this to true if it wishes to cancel the thread
		Public Sub Set_Percent_Complete(x As Object, y As Object)
			' Rounds the ratio to a whole percent and clamps it to 0–100. For example 3 and 4 give
			' 75, 5 and 4 give 125 clamped to 100, and 1 and 8 give 12.5, which CInt rounds to
			' even as 12. A zero y yields Infinity or NaN, and CInt throws OverflowException.
			Me.Percent_Complete = CInt(100 * CDbl(x) / CDbl(y))
			If Percent_Complete < 0 Then
				Percent_Complete = 0
			ElseIf Percent_Complete > 100 Then
				Percent_Complete = 100
			End If
		End Sub
	End Class
	Public Event OnProgress(ByVal Sender As ThreadManagerWithProgress, ByVal e As OnProgressEventArgs)
	Private Delegate Sub Delegate_Raise_OnProgress(ByVal e As OnProgressEventArgs)
	Private Log As Logger = New Logger()

	Public Class ThreadWithProgressState
		Inherits ThreadState
		Public Overridable Function CreateOnProgressEventArgs() As OnProgressEventArgs
			Return New OnProgressEventArgs
		End Function
	End Class

	''' <summary>
	''' Narrows the base lookup to the progress state type; a plain ThreadState fails that
	''' conversion at run time.
	''' </summary>
	Protected Shadows Function Thread_State() As ThreadWithProgressState
		Return MyBase.Thread_State
	End Function

	Protected Sub Raise_OnProgress()
		Dim e As OnProgressEventArgs = Thread_State.CreateOnProgressEventArgs
		Raise_OnProgress(e)
	End Sub

	Protected Sub Raise_OnProgress(x As Object, y As Object)
		' TryCast accepts states that are not ThreadWithProgressState and falls back to plain
		' event args.
		Dim State As ThreadWithProgressState = TryCast(MyBase.Thread_State(), ThreadWithProgressState)
		Dim e As OnProgressEventArgs = If(State IsNot Nothing, State.CreateOnProgressEventArgs(), New OnProgressEventArgs)
		e.Set_Percent_Complete(x, y)
		Raise_OnProgress(e)
	End Sub

	Protected Sub Raise_OnProgress(ByVal e As OnProgressEventArgs)
		Try
			e.Thread_UID = Thread_State.UID
			If InvokeRequired() Then
				Dim Dlgt As New Delegate_Raise_OnProgress(AddressOf Do_Raise_OnProgress)
				Any_Form.Invoke(Dlgt, e)
			Else
				Do_Raise_OnProgress(e)
			End If
		Catch ex2 As Exception
			Log.Error(ex2, "error during OnCancelled event creation")
		End Try
	End Sub

	''' <summary>
	''' Runs on the form's thread when marshalled. Request_Cancel is checked only after every
	''' handler has returned, and the cancel uses the UID Raise_OnProgress stored.
	''' </summary>
	Private Sub Do_Raise_OnProgress(ByVal e As OnProgressEventArgs)
		RaiseEvent OnProgress(Me, e)
		If e.Request_Cancel Then
			Log.Debug("Progress event handler requested cancel")
			Cancel(e.Thread_UID)
		End If
	End Sub
End Class

Friend Class OldToArray
	Private Log As Logger = New Logger()
	''' <summary>converts a parameter array into a simple array</summary>
	Public Shared Function [String](ByVal ParamArray Values()) As String()
		' A lone Nothing argument yields Nothing rather than a one-element array; Get_Query_Value
		' checks for that result.
		If Values.Length = 1 AndAlso Values(0) Is Nothing Then
			Return Nothing
		Else
			Dim Out(Values.Length - 1) As String
			For i As Integer = 0 To Values.Length - 1
				out(i) = Values(i).ToString
			Next
			Return Out
		End If
	End Function

	''' <summary>converts a collection into a simple array</summary>
	Public Shared Function [String](ByVal List As ICollection) As String()
		' An empty collection declares Out(-1), which is a zero-length array, not an error.
		Dim Out(List.Count - 1) As String
		Dim idx As Integer = 0
		For Each Item As Object In List
			out(idx) = Item.ToString
			idx += 1
		Next
		Return out
	End Function

	''' <summary>converts a parameter array into a simple array</summary>
	Public Shared Function [Bool](ByVal ParamArray Values() As Boolean) As Boolean()
		Dim Out(Values.Length - 1) As Boolean
		For i As Integer = 0 To Values.Length - 1
			out(i) = Values(i)
		Next
		Return Out
	End Function

	''' <summary>converts a parameter array into a simple array</summary>
	Public Shared Function [Int](ByVal ParamArray Values() As Integer) As Integer()
		Dim Out(Values.Length - 1) As Integer
		For i As Integer = 0 To Values.Length - 1
			out(i) = Values(i)
		Next
		Return Out
	End Function

	''' <summary>converts a parameter array into a simple array</summary>
	Public Shared Function [Double](ByVal ParamArray Values() As Double) As Double()
		Dim Out(Values.Length - 1) As Double
		For i As Integer = 0 To Values.Length - 1
			out(i) = Values(i)
		Next
		Return Out
	End Function
	Public Shared Function [Object](ByVal ParamArray Values() As Object) As Object()
		Dim Out(Values.Length - 1) As Object
		For i As Integer = 0 To Values.Length - 1
			out(i) = Values(i)
		Next
		Return Out
	End Function
End Class

''' <summary>
''' Holds a base URL and query pairs. By default each key keeps one value in a hashtable and the
''' query is rebuilt on each read. With Allow_Duplicate_Keys, encoded pairs are appended to the
''' Query string in call order.
''' </summary>
Public Class UrlBuilder
	Public Allow_Duplicate_Keys As Boolean = False
	Public Filter_Empty_Values As Boolean = True 'calls to add_arg with Value="" will be ignored
	Private Query_Args As Hashtable = New Hashtable
	Private Query As String 'value used when duplicate keys are permitted;  this query is not sorted and the order is not preserved

	Private _Base_URL As String = ""
	Public Property Base_URL() As String
		Get
			Return _Base_URL
		End Get
		Set(ByVal value As String)
			_Base_URL = Regex.Replace(value, "\?.*", "")
			For Each Kvp As DictionaryEntry In BetterUri.Decode_Query_String(value, False, True)
				Add_Query(Kvp.Key.ToString, Kvp.Value)
			Next
		End Set
	End Property

	'property that returns current url
	Public ReadOnly Property Url() As String
		Get
			If Allow_Duplicate_Keys = False Then
				'build a query string when duplicates are NOT allowed
				Query = ""
				' Hashtable enumeration order is unspecified, so pairs may not come out in
				' insertion order.
				For Each Kvp As DictionaryEntry In Query_Args
					If Query <> "" Then Query &= "&"
					Query &= StringUtils.Format("{}={}", Encode(Kvp.Key), Encode(Kvp.Value))
				Next
			End If

			' Query starts as Nothing, which VB's = treats as equal to "", so a fresh builder
			' returns the bare base URL.
			If Query = "" Then
				Return Base_URL
			Else
				Return Base_URL & "?" & Query
			End If
		End Get
	End Property

	'constructors
	Public Sub New()
	End Sub
	Public Sub New(ByVal Base_URL As String)
		Me.Base_URL = Base_URL
	End Sub
	Public Sub New(ByVal Base_URL As String, ByVal Allow_Duplicate_Keys As Boolean)
		' Set before Base_URL, so the setter stores the URL's own pairs in the chosen mode.
		Me.Allow_Duplicate_Keys = Allow_Duplicate_Keys
		Me.Base_URL = Base_URL
	End Sub

	Public Shared Function Absolute_URL(Base_URL As String, URL As String) As String
		Dim Absolute_Uri As Uri = New Uri(New Uri(Base_URL), URL)
		Return Absolute_Uri.AbsoluteUri
	End Function
	Public Shared Function Encode(ByVal obj As Object) As String
		' UrlEncode gives lowercase escapes and "+" for spaces. The replaces then force %27 for
		' apostrophes and put commas and slashes back as literals, so "a b,c/d'e" becomes
		' "a+b,c/d%27e".
		Dim Out As String = HttpUtility.UrlEncode(obj.ToString)
		Out = Regex.Replace(Out, "'", "%27")
		Out = Regex.Replace(Out, "%2c", ",")
		Out = Regex.Replace(Out, "%2f", "/")
		Return Out
	End Function

	Public Shared Function Decode(ByVal obj As Object) As String
		' UrlDecode also turns "+" back into a space.
		Return HttpUtility.UrlDecode(obj.ToString)
	End Function

	Public Sub Add_Query(ByVal Key As String, ByVal Value As Object)
		' With filtering on, a pair such as "a=" in a URL given to Base_URL is dropped.
		If Value.ToString = "" And Filter_Empty_Values Then Return
		If Allow_Duplicate_Keys Then
			Key = Encode(Key)
			Value = Encode(Value)
			If Query <> "" Then Query &= "&"
			Query &= Key & "=" & Value.ToString
		Else
			' Assigning by key overwrites, so the last value added for a key wins; values stay raw
			' here and are encoded when Url is built.
			Query_Args(Key) = Value.ToString
		End If
	End Sub
	Public Sub Remove_Query()
		Query_Args.Clear()
		Query = ""
	End Sub
	Public Sub Remove_Query(ByVal Key As String)
		If Allow_Duplicate_Keys Then
			Key = Encode(Key)
			' Drops every pair with this key, then trims a leading "&". For "a=1&b=2&a=3", both a
			' pairs are removed, leaving "&b=2", which becomes "b=2".
			Query = Regex.Replace(Query, "(^|&)" & Regex.Escape(Key) & "=[^=&]*", "").TrimStart("&"c)
		Else
			If Query_Args.Contains(Key) Then Query_Args.Remove(Key)
		End If
	End Sub

	Public Function Has_Query(ByVal Key As String) As Boolean
		If Allow_Duplicate_Keys Then
			Key = Encode(Key)
			Return Regex.IsMatch(Url, "[&?]" & Key & "[=$]")
		Else
			Return Query_Args.ContainsKey(Key)
		End If
	End Function

	Public Function Get_Query_Keys() As String()
		If Allow_Duplicate_Keys Then
			Dim outlist As New ArrayList
			' Each key is reported once per occurrence, so "?a=1&b=2&a=3" gives a, b, a.
			For Each m As Match In Regex.Matches(Url, "[&?]([^&=]+)")
				outlist.Add(Decode(m.Result("$1")))
			Next
			Return OldToArray.String(outlist.ToArray)
		Else
			Return OldToArray.String(Query_Args.Keys)
		End If
	End Function

	Public Function Get_Query_Values(ByVal Key As String) As String()
		If Allow_Duplicate_Keys Then
			Key = Encode(Key)
			Dim outlist As New ArrayList
			' Collects every value for the key in query order; "a=1&a=2" gives "1" and "2".
			For Each m As Match In Regex.Matches(Url, "[&?]" & Key & "=([^&=]*)")
				outlist.Add(Decode(m.Result("$1")))
			Next
			Return OldToArray.String(outlist.ToArray)
		Else
			' Hashtable mode can hold at most one value per key.
			Return OldToArray.String(Query_Args(Key))
		End If
	End Function
	Public Function Get_Query_Value(ByVal Key As String) As String
		Dim Values() As String = Get_Query_Values(Key)
		' Nothing means the key is absent, so callers get Nothing rather than an exception.
		If Values Is Nothing OrElse Values.Length = 0 Then
			Return Nothing
		Else
			Return Values(0)
		End If
	End Function

	Public Overrides Function ToString() As String
		Return Url
	End Function
End Class

'a class for doubles that can be bounded
Public Class DoubleWithBounds
	''' <summary>
	''' Minimum, Maximum and Label are left out of XML serialization, so only Value round-trips. On
	''' load it is checked against whatever bounds the new object has by then.
	''' </summary>
	<Xml.Serialization.XmlIgnore()>
	Public Minimum As Double = Double.MinValue
	<Xml.Serialization.XmlIgnore()>
	Public Maximum As Double = Double.MaxValue
	<Xml.Serialization.XmlIgnore()>
	Public Label As String = "Double"
	Private _Double As Double
	Public Sub New()
	End Sub
	'validates before setting value
	Public Property Value() As Double
		Get
			Return _Double
		End Get
		Set(ByVal Value As Double)
			Dim Error_Msg As String = ""
			' On failure the stored value is left unchanged and the message goes into the
			' exception.
			If Is_Valid(Value, Error_Msg) Then
				_Double = Value
			Else
				Throw New ApplicationException(Error_Msg)
			End If
		End Set
	End Property

	'checks current field value
	'returns validity, and if invalid, an error message
	Public Function Is_Valid(Optional ByRef Error_Msg As String = "") As Boolean
		' Rechecks the stored value, which can fail after Minimum or Maximum have been changed.
		Return Is_Valid(Value, Error_Msg)
	End Function

	'checks given input
	'returns validity, and if invalid, an error message
	Public Function Is_Valid(ByVal value As Double, Optional ByRef Error_Msg As String = "") As Boolean
		' With Minimum 0 and Maximum 10, 12 fails with "Double '12' is greater than the maximum
		' value allowed, '10'". NaN compares false both ways, so it passes.
		If value < Minimum Then
			Error_Msg = String.Format("{0} '{1}' is less than the minimum value allowed, '{2}'", Label, value, Minimum)
			Return False
		ElseIf value > Maximum Then
			Error_Msg = String.Format("{0} '{1}' is greater than the maximum value allowed, '{2}'", Label, value, Maximum)
			Return False
		Else
			Error_Msg = ""
			Return True
		End If
	End Function
End Class
