Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Xml

Public Class MailtoUri

    Public ReadOnly Property Is_Mailto As Boolean
    Public ReadOnly Property To_Addresses_List As String()
        Get
            Return _To_Addresses.Split(",".ToCharArray)
        End Get
    End Property
    Dim _To_Addresses As String
    Public ReadOnly Property To_Addresses As String
        Get
            Return _To_Addresses
        End Get
    End Property
    Public Subject As String = ""
    Public Body As String = ""

    Private Log As New Logger
    Private sUri As String

    Public Sub New(Uri As String)
        Log.Debug("url before: {}", Uri)
        sUri = Regex.Replace(Uri, "(?<=\?.*)\+", "%20")
        Log.Debug("url after: {}", sUri)
        ' The pattern is not anchored, so "mailto:" may appear anywhere in the text. It needs at
        ' least two characters after the colon, the first not whitespace. When there is no match,
        ' _To_Addresses stays Nothing and Subject and Body stay empty.
        Dim Reg_Out As Match = Regex.Match(Uri, "mailto:(\S.+)")
        _Is_Mailto = Reg_Out.Success
        If Is_Mailto = True Then
            Dim Address_Info As String = Reg_Out.Result("$1")
            Reg_Out = Regex.Match(Address_Info, "\?")
            If Reg_Out.Success = True Then
                _To_Addresses = Reg_Out.Result("$`")
                Dim Hash As Hashtable = BetterUri.Decode_Query_String(Reg_Out.Result("$'"), True, False)
                If Hash.Contains("subject") Then
                    Subject = Hash.Item("subject").ToString
                End If
                If Hash.Contains("body") Then
                    Body = Hash.Item("body").ToString
                End If
            Else
                _To_Addresses = Address_Info
            End If
            Log.Debug("To_Addresses: {}", _To_Addresses)
        End If
    End Sub

    Public Sub New(Uri As Uri)
        ' AbsoluteUri is the escaped form, so the text parsed here may hold percent escapes the
        ' caller did not type.
        Me.New(Uri.AbsoluteUri)
    End Sub

    Public Overrides Function ToString() As String
        Return sUri
    End Function

End Class

Public Class MiscUtils

    Private Shared Mutexes As New Hashtable

    Private Shared Log As New Logger

    ''' <summary>
    ''' Launches a command, it's the same as running it from a command prompt. The current process continues to run.
    ''' </summary>
    ''' <param name="What_To_Launch">Either a command to be run like: "notepad.exe", or a url to be opened like: "http://www.google.com/"</param>
    ''' <param name="Command_Line_Arguments">Optional arguments passed to the command as command line arguments. This needs to be formatted as you would if you were passing
    ''' arguments to the command line. Things like: "filename" or -r "filename". If you include spaces you need to quote those arguments with double quotes. Ex: "My File.txt"</param>
    ''' <remarks></remarks>
    Public Shared Sub Launch_Command(ByVal What_To_Launch As String, ByVal ParamArray Command_Line_Arguments() As Object)
        ' With exactly one String argument, Visual Basic picks the Optional String overload below
        ' instead of this one. That argument is then passed raw and unquoted; with two or more
        ' arguments, each is quoted here.
        System.Diagnostics.Process.Start(What_To_Launch, Gen_Command_Args(Command_Line_Arguments))
    End Sub

    Public Shared Sub Launch_Command(ByVal What_To_Launch As String, Optional ByVal Command_Line_Arguments As String = "")
        System.Diagnostics.Process.Start(What_To_Launch, Command_Line_Arguments)
    End Sub
    ''' <summary>
    ''' Launches a command, it's the same as running it from a command prompt. The current process blocks until the command is finished.
    ''' </summary>
    ''' <param name="What_To_Launch">Either a command to be run like: "notepad.exe", or a url to be opened like: "http://www.google.com/"</param>
    ''' <param name="Command_Line_Arguments">Optional arguments passed to the command as command line arguments. This needs to be formatted as you would if you were passing
    ''' arguments to the command line. Things like: "filename" or -r "filename". If you include spaces you need to quote those arguments with double quotes. Ex: "My File.txt"</param>
    ''' <returns>Returns the exit code of the command</returns>
    ''' <remarks></remarks>
    Public Shared Function Run_Command(ByVal What_To_Launch As String, ByVal ParamArray Command_Line_Arguments() As Object) As Integer
        Return Run_Command(What_To_Launch, Gen_Command_Args(Command_Line_Arguments))
    End Function

    ''' <summary>
    ''' Launches a command, it's the same as running it from a command prompt. The current process blocks until the command is finished.
    ''' </summary>
    ''' <param name="What_To_Launch">Either a command to be run like: "notepad.exe", or a url to be opened like: "http://www.google.com/"</param>
    ''' <param name="Command_Line_Arguments">Optional arguments passed to the command as command line arguments. This needs to be formatted as you would if you were passing
    ''' arguments to the command line. Things like: "filename" or -r "filename". If you include spaces you need to quote those arguments with double quotes. Ex: "My File.txt"</param>
    ''' <returns>Returns the exit code of the command</returns>
    ''' <remarks></remarks>
    Public Shared Function Run_Command(ByVal What_To_Launch As String, Optional ByVal Command_Line_Arguments As String = "") As Integer
        Dim P As Process = System.Diagnostics.Process.Start(What_To_Launch, Command_Line_Arguments)
        ' A URL or document handed to a handler that is already running starts no process, so
        ' there is nothing to wait for.
        If P Is Nothing Then Return 0
        ' ExitCode is only readable after the process has exited, hence the wait. This blocks the
        ' calling thread, including a UI thread, for as long as the command runs.
        P.WaitForExit()
        Return P.ExitCode
    End Function

    ''' <summary>
    ''' Launches a command, it's the same as running it from a command prompt. The current process blocks until the command is finished. This generates the command args not running the command itself.
    ''' </summary>
    ''' <param name="Command_Line_Arguments">Optional arguments passed to the command as command line arguments. This needs to be formatted as you would if you were passing
    ''' arguments to the command line. Things like: "filename" or -r "filename". If you include spaces you need to quote those arguments with double quotes. Ex: "My File.txt"</param>
    ''' <returns>Returns the exact command line arguments generated by this function used to launch the command line. In MiscUtils these wind up in Launch_Command or Run_Command</returns>
    ''' <remarks></remarks>
    Public Shared Function Gen_Command_Args(ByVal ParamArray Command_Line_Arguments() As Object) As String
        Dim Args As String = ""
        If Command_Line_Arguments.Length > 0 Then
            ' Each argument is wrapped in double quotes and the result starts with a space: ("-r",
            ' "My File.txt") gives ` "-r" "My File.txt"`. Double quotes inside an argument pass
            ' through unchanged. No arguments gives "".
            Args = " """ & Join(Command_Line_Arguments, """ """) & """"
        End If
        Log.Debug("Gen_Command_Args={}", Args)
        Return Args
    End Function

    ''' <summary>
    ''' Launch a url, it's the same as clicking on it in the browser window
    ''' </summary>
    ''' <param name="URL">The URL to launch</param>
    ''' <remarks></remarks>
    Public Shared Sub LaunchURL(ByVal URL As String)
        ' Process.Start with a single string uses the shell on .NET Framework, so a URL opens in
        ' the default browser and a file in its associated program.
        System.Diagnostics.Process.Start(URL)
    End Sub

    ''' <summary>
    ''' Stops the current process
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Stop_Process()
        ' Kill ends the process at once, so no Finally blocks, form closing events or shutdown
        ' handlers run.
        System.Diagnostics.Process.GetCurrentProcess.Kill()
    End Sub

    Public Shared Function Running_Under_IDE() As Boolean
        Return System.Diagnostics.Debugger.IsAttached
    End Function

    ''' <summary>
    ''' Concatenates all of the exception messages in an exception stack
    ''' </summary>
    ''' <param name="ex">the exception to concat</param>
    ''' <returns>the concatenated exceptions</returns>
    ''' <remarks></remarks>
    Public Shared Function Concat_Exceptions(ByVal ex As Exception) As String
        Dim Result As String = ex.Message
        While ex.InnerException IsNot Nothing
            ex = ex.InnerException
            Result &= "; " & ex.Message
        End While
        ' Drops the TargetInvocationException wrapper text so errors raised through reflection
        ' show their real cause: "Exception has been thrown by the target of an invocation.; Bad
        ' value" becomes "Bad value". The text is removed only where "; " follows, so it stays
        ' when it is the last message in the chain.
        Result = Regex.Replace(Result, "Exception has been thrown by the target of an invocation\.(; )", "")
        Return Result
    End Function

    Public Shared Function Concat_Stack_Traces(ByVal ex As Exception) As String
        ' Used when StackTrace is empty, as for an exception that was created but never thrown.
        Const NO_STACK_TRACE As String = "<No Stack Trace>"

        Dim SB As New System.Text.StringBuilder
        Dim Msg_Prefix As String = ""
        Dim Trace_Prefix As String = ""
        ' Runs at least once, so ex must not be Nothing. Each inner level adds "---" to the
        ' message prefix and three spaces to the trace indent: the outer message line starts " ",
        ' the next "--- ", the one after "------ ".
        Do
            SB.Append(Msg_Prefix & " " & ex.Message & Environment.NewLine)
            Dim ST As String = If(String.IsNullOrEmpty(ex.StackTrace), NO_STACK_TRACE, ex.StackTrace)
            SB.Append(StringUtils.Indent(ST, Trace_Prefix & " ") & Environment.NewLine)
            Msg_Prefix &= "---"
            Trace_Prefix &= "   "
            ex = ex.InnerException
        Loop While ex IsNot Nothing

        Return SB.ToString
    End Function

    ''' <summary>
    ''' Checks if a ThreadAbortException is somewhere in an exception stack
    ''' </summary>
    ''' <param name="ex">the exception stack to check</param>
    ''' <returns>true if a ThreadAbortException is present in the stack, false if not</returns>
    ''' <remarks></remarks>
    Public Shared Function Thread_Aborted(ByVal ex As Exception) As Boolean
        ' Walks the InnerException chain starting with ex itself, which must not be Nothing. The
        ' comparison is by exact type.
        While ex.GetType IsNot GetType(Threading.ThreadAbortException)
            If ex.InnerException Is Nothing Then
                Return False
            Else
                ex = ex.InnerException
            End If
        End While
        Return True
    End Function

    ''' <summary>
    ''' Concats an exception to the Explanation
    ''' </summary>
    ''' <param name="Explanation">The explanation to prepend to the exception</param>
    ''' <param name="ex">the exception stack to concat</param>
    ''' <returns>the concated exception</returns>
    ''' <remarks></remarks>
    Public Shared Function Explain_Exception(ByVal Explanation As String, ByVal ex As Exception) As String
        Return Explanation & ": " & Concat_Exceptions(ex)
    End Function

    ''' <summary>
    ''' Retuns the type of the caller of this function
    ''' </summary>
    ''' <param name="Stack_Frame_Index">the stack frame to check</param>
    ''' <returns>the type of the caller</returns>
    ''' <remarks></remarks>
    Public Shared Function Caller(ByVal Stack_Frame_Index As Integer) As System.Type
        Try
            ' Frame 0 is this method and frame 1 its caller. Through Caller(), frame 3 is the
            ' caller of the method that called Caller(); Caller_Info() counts the same way. JIT
            ' inlining can remove frames and shift these indexes.
            Dim Stack_Trace As New Diagnostics.StackTrace
            Dim Stack As Diagnostics.StackFrame = Stack_Trace.GetFrame(Stack_Frame_Index)
            Dim Method As Reflection.MethodBase = Stack.GetMethod
            Return Method.ReflectedType
        Catch ex As Exception
            ' A frame index past the end of the stack ends here as an ApplicationException
            ' wrapping the original error; constructor frames are fine.
            Throw New ApplicationException("unable to determine a caller using reflection", ex)
        End Try
    End Function

    ''' <summary>
    ''' Retuns the type of the caller of this function
    ''' </summary>
    ''' <returns>the type of the caller</returns>
    ''' <remarks></remarks>
    Public Shared Function Caller() As System.Type
        Return Caller(3)
    End Function

    Public Shared Function Current_Assembly() As Reflection.Assembly
        ' Frame 3 is the caller of the method that called Current_Assembly, not that method
        ' itself.
        Return Reflection.Assembly.GetAssembly(Caller(3))
    End Function

    Public Shared Function Current_Assembly_File_Info() As IO.FileInfo
        ' Because Current_Assembly adds a frame, frame 3 there is the method that called
        ' Current_Assembly_File_Info.
        Return New IO.FileInfo(Current_Assembly.Location)
    End Function

    ''' <summary>
    ''' Retrieves detailed caller info including class name, method name, line number, etc.
    ''' </summary>
    ''' <returns>A string containing the caller info</returns>
    ''' <remarks></remarks>
    Public Shared Function Caller_Info(ByVal Stack_Frame_Index As Integer) As String
        Dim Stack_Trace As New Diagnostics.StackTrace
        Dim Stack As Diagnostics.StackFrame = Stack_Trace.GetFrame(Stack_Frame_Index)
        Dim Info As New Text.StringBuilder
        Dim Method As Reflection.MethodBase = Stack.GetMethod
        If Method IsNot Nothing Then
            Info.Append(Method.DeclaringType.ToString & "::" & Method.ToString)
        End If
        Dim Line As Integer = Stack.GetFileLineNumber
        If Line <> 0 Then ' just don't add if unknown
            Info.Append(", line " & Line.ToString)
        End If
        Return Info.ToString
    End Function

    ''' <summary>
    ''' Retrieves detailed caller info including class name, method name, line number, etc.
    ''' </summary>
    ''' <returns>A string containing the caller info</returns>
    ''' <remarks></remarks>
    Public Shared Function Caller_Info() As String
        Return Caller_Info(3)
    End Function

End Class


Friend Class DynamicMember

    Public Shared Property Any(ByVal Instance As Object, ByVal Member_Name As String) As Object
        Get
            ' Reads a field or property by its exact, case-sensitive name; a missing name raises a
            ' MissingMemberException.
            Return Instance.GetType.InvokeMember(Member_Name, BindingFlags.GetField Or BindingFlags.GetProperty, Nothing, Instance, Nothing)
        End Get
        Set(value As Object)
            ' The value is passed as the single argument of the field or property set.
            Instance.GetType.InvokeMember(Member_Name, BindingFlags.SetField Or BindingFlags.SetProperty, Nothing, Instance, New Object() {value})
        End Set
    End Property

    Public Shared Property [Boolean](ByVal Instance As Object, ByVal Member_Name As String) As Boolean
        Get
            Return CBool(Any(Instance, Member_Name))
        End Get
        Set(value As Boolean)
            Any(Instance, Member_Name) = value
        End Set
    End Property

    Public Shared Property [Integer](ByVal Instance As Object, ByVal Member_Name As String) As Integer
        Get
            ' CInt uses Visual Basic conversion, so 2.5 becomes 2 and 3.5 becomes 4, and a
            ' non-numeric string throws InvalidCastException.
            Return CInt(Any(Instance, Member_Name))
        End Get
        Set(value As Integer)
            Any(Instance, Member_Name) = value
        End Set
    End Property

    Public Shared Property [Single](ByVal Instance As Object, ByVal Member_Name As String) As Single
        Get
            Return CSng(Any(Instance, Member_Name))
        End Get
        Set(value As Single)
            Any(Instance, Member_Name) = value
        End Set
    End Property

    Public Shared Property [Double](ByVal Instance As Object, ByVal Member_Name As String) As Double
        Get
            Return CDbl(Any(Instance, Member_Name))
        End Get
        Set(value As Double)
            Any(Instance, Member_Name) = value
        End Set
    End Property

    Public Shared Property [String](ByVal Instance As Object, ByVal Member_Name As String) As String
        Get
            ' Converted implicitly, so a Nothing member value returns Nothing.
            Return Any(Instance, Member_Name)
        End Get
        Set(value As String)
            Any(Instance, Member_Name) = value
        End Set
    End Property

End Class

Public Class ReflectionUtilsOld

    Public Shared Function Loaded_Assemblies_Info() As String
        Dim AssemblyInfo As String = ""
        Dim nl As String = Environment.NewLine
        Dim asm As Assembly
        ' List sorting is not supported yet, so I use the Hash and Sort method
        Dim SortedHash As New Hashtable
        For Each asm In AppDomain.CurrentDomain.GetAssemblies
            ' Keyed by FullName, so two loaded assemblies with the same full name appear once,
            ' with the later one winning.
            SortedHash(asm.FullName) = asm
        Next
        Dim Keys(SortedHash.Keys.Count - 1) As String
        SortedHash.Keys.CopyTo(Keys, 0)
        ' Array.Sort on strings compares using the current culture.
        Array.Sort(Keys)
        For Each Key As String In Keys
            asm = SortedHash(Key)
            Dim AssemblyName As AssemblyName = asm.GetName
            AssemblyInfo &= AssemblyName.Name & nl
            AssemblyInfo &= "   Version: " & AssemblyName.Version.ToString & nl
            Dim Att As Object() = asm.GetCustomAttributes(GetType(System.Reflection.AssemblyInformationalVersionAttribute), False)   'get the informational version
            AssemblyInfo &= "   Info Version: "
            If Att.Length >= 1 Then
                AssemblyInfo &= Gen_Field(DirectCast(Att(0), System.Reflection.AssemblyInformationalVersionAttribute).InformationalVersion) & nl
            Else
                AssemblyInfo &= Gen_Field("") & nl
            End If
            ' CodeBase is a file URI, not a plain path.
            AssemblyInfo &= "   Location: " & Gen_Field(AssemblyName.CodeBase) & nl
            AssemblyInfo &= "   Public Key Token: " & Gen_Key(AssemblyName.GetPublicKeyToken) & nl
            AssemblyName = Nothing
        Next
        Return AssemblyInfo
    End Function

    ''' <summary>
    ''' "&lt;null&gt;" and "&lt;empty&gt;" keep null and empty values distinguishable in the
    ''' listing.
    ''' </summary>
    Private Shared Function Gen_Field(ByVal Obj As Object) As String
        If Obj Is Nothing Then
            Return "<null>"
        Else
            Dim Result As String = Obj.ToString()
            If Result = "" Then
                Result = "<empty>"
            End If
            Return Result
        End If
    End Function

    Private Shared Function Gen_Key(ByVal Key As Byte()) As String
        If Key Is Nothing Then
            Return "<null>"
        Else
            Return New System.Security.Permissions.StrongNamePublicKeyBlob(Key).ToString()
        End If
    End Function
End Class

''' <summary>
''' Generates type or object information about an object
''' </summary>
Public Class TypeDebugger

    Public MemberTypes As MemberTypes = MemberTypes.All
    Public ObjectTypes As ObjectTypes = ObjectTypes.Both
    Public VisibilityTypes As VisibilityTypes = VisibilityTypes.Public

    Dim Obj As Object ' the instance
    Dim Type As Type ' the type
    Dim String_Builder As Text.StringBuilder
    Dim XML_Writer As XmlTextWriter

    Public Sub New(ByVal Obj As Object)
        Me.Obj = Obj
        ' Obj must not be Nothing. The Type overload leaves Obj Nothing, so instance values are
        ' read against Nothing and report errors.
        Me.Type = Obj.GetType
    End Sub

    Public Sub New(ByVal Type As Type)
        Me.Type = Type
    End Sub

    ''' <summary>
    ''' Generates a type or object report based on the specified Messages, VisibilityTypes, ObjectTypes, and MemberTypes
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Generate()
        Me.String_Builder = New Text.StringBuilder
        Me.XML_Writer = New XML.XmlTextWriter(New IO.StringWriter(Me.String_Builder))
        Dim Static_Flags As BindingFlags = Reflection.BindingFlags.Static
        Dim Instance_Flags As BindingFlags = Reflection.BindingFlags.Instance
        ' If neither visibility check passes, the flags carry no Public or NonPublic bit. Every
        ' Get* call below then returns an empty array, giving empty sections.
        If Has_Flag(VisibilityTypes, VisibilityTypes.Private) Then
            Static_Flags = Static_Flags Or BindingFlags.NonPublic
            Instance_Flags = Instance_Flags Or BindingFlags.NonPublic
        End If
        If Has_Flag(VisibilityTypes, VisibilityTypes.Public) Then
            Static_Flags = Static_Flags Or BindingFlags.Public
            Instance_Flags = Instance_Flags Or BindingFlags.Public
        End If
        With Me.XML_Writer
            .Formatting = Xml.Formatting.Indented
            .Indentation = 4
            ' True adds standalone="yes". Because the writer wraps a StringWriter, the declared
            ' encoding is utf-16.
            .WriteStartDocument(True)
            .WriteStartElement("type_debug")
            .WriteStartElement("meta_data")
            .WriteElementString("date", Date.Now.ToString)
            .WriteElementString("fullname", Me.Type.FullName)
            .WriteElementString("namespace", Me.Type.Namespace)
            .WriteElementString("name", Me.Type.Name)
            .WriteElementString("module", Me.Type.Module.ToString)
            .WriteElementString("assembly", Me.Type.Assembly.ToString)
            .WriteElementString("member_type", Me.Type.MemberType.ToString)
            .WriteElementString("base_type", Me.Type.BaseType?.FullName)
            .WriteEndElement() ' meta_data

            ' constructors
            .WriteStartElement("constructors")
            ' Each section is queried twice, static then instance. Add_Member writes a static or
            ' instance element only when ObjectTypes includes that kind.
            Add_Member(MemberTypes.Constructor, Me.Type.GetConstructors(Static_Flags), ObjectTypes.Static)
            Add_Member(MemberTypes.Constructor, Me.Type.GetConstructors(Instance_Flags), ObjectTypes.Instance)
            .WriteEndElement()

            ' properties
            .WriteStartElement("properties")
            Add_Member(MemberTypes.Property, Me.Type.GetProperties(Static_Flags), ObjectTypes.Static)
            Add_Member(MemberTypes.Property, Me.Type.GetProperties(Instance_Flags), ObjectTypes.Instance)
            .WriteEndElement()

            ' fields
            .WriteStartElement("fields")
            Add_Member(MemberTypes.Field, Me.Type.GetFields(Static_Flags), ObjectTypes.Static)
            Add_Member(MemberTypes.Field, Me.Type.GetFields(Instance_Flags), ObjectTypes.Instance)
            .WriteEndElement()

            ' methods
            .WriteStartElement("methods")
            Add_Member(MemberTypes.Method, Me.Type.GetMethods(Static_Flags), ObjectTypes.Static)
            Add_Member(MemberTypes.Method, Me.Type.GetMethods(Instance_Flags), ObjectTypes.Instance)
            .WriteEndElement()

            .WriteStartElement("events")
            Add_Member(MemberTypes.Event, Me.Type.GetEvents(Static_Flags), ObjectTypes.Static)
            Add_Member(MemberTypes.Event, Me.Type.GetEvents(Instance_Flags), ObjectTypes.Instance)
            .WriteEndElement()

            .WriteEndElement() 'type_debug
            ' Close flushes buffered output into String_Builder, so ToXMLString is complete only
            ' after Generate returns.
            .Close()
        End With
    End Sub

    Public ReadOnly Property ToXMLString() As String
        Get
            ' String_Builder is Nothing until Generate has run; each Generate call starts a new
            ' builder.
            Return Me.String_Builder.ToString
        End Get
    End Property

    Private Sub Add_Member(ByVal Member_Type As MemberTypes, ByVal Member_List() As Reflection.MemberInfo, ByVal Object_Type As ObjectTypes)
        Static Trim_RegEx As New System.Text.RegularExpressions.Regex("\s+")
        ' check the requested Member_Type and Object_Type
        If Not (Not ((Me.MemberTypes And Member_Type) = Member_Type) Or Not ((Me.ObjectTypes And Object_Type) = Object_Type)) Then
            Dim Obj_Type As String = IIf(Object_Type = ObjectTypes.Instance, "instance", "static").ToString
            With Me.XML_Writer
                .WriteStartElement(Obj_Type)
                Dim mi As Reflection.MemberInfo
                For Each mi In Member_List
                    .WriteStartElement("member")
                    ' Splits MemberInfo.ToString at the first whitespace run: "Int32 Count" gives
                    ' type "Int32" and name "Count", and "Void Add(System.String)" gives type
                    ' "Void" and name "Add(System.String)".
                    Dim Match As Text.RegularExpressions.Match = Trim_RegEx.Match(mi.ToString)
                    If Not Match.Success Then Throw New ApplicationException("could not parse member type in " & mi.ToString)
                    .WriteElementString("name", Match.Result("$'"))
                    .WriteElementString("type", Match.Result("$`"))
                    If Member_Type = MemberTypes.Field Or Member_Type = MemberTypes.Property Then
                        Dim Value As String
                        Try
                            If Object_Type = ObjectTypes.Instance Then
                                Value = mi.DeclaringType.InvokeMember(mi.Name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.GetField Or BindingFlags.GetProperty, Nothing, Me.Obj, New Object() {}).ToString
                            Else
                                Value = mi.DeclaringType.InvokeMember(mi.Name, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.GetField Or BindingFlags.GetProperty, Nothing, Nothing, New Object() {}).ToString
                            End If
                        Catch ex As Exception
                            ' Any read failure becomes the value text, including a Nothing value
                            ' whose ToString call fails, so one member cannot abort the report.
                            Value = "error invoking member: " & MiscUtils.Concat_Exceptions(ex)
                        End Try
                        .WriteElementString("value", Value)
                    End If
                    .WriteEndElement()
                Next
                .WriteEndElement()
            End With
        End If
    End Sub

    Private Function Has_Flag(ByVal Value As Integer, ByVal Flag As Integer) As Boolean
        Return (Value And Flag) = Flag
    End Function

End Class

Public Class SimpleDataTable

    Inherits DataTable

    Dim Log As New Logger

    Public Sub New()
    End Sub

    Public Sub New(ByVal ParamArray Columns() As String)
        Add_Columns(Columns)
    End Sub

    Public Sub New(ByVal Data_Type As Type, ByVal ParamArray Columns() As String)
        Add_Columns(Data_Type, Columns)
    End Sub

    Public Sub New(ByVal Source_Table As DataTable, ByVal Copy_Data As Boolean)
        Dim Column As DataColumn
        For Each Column In Source_Table.Columns
            ' Copies only column names and types, not keys, constraints or defaults. Rows added
            ' below match by position.
            Me.Columns.Add(Column.ColumnName, Column.DataType)
        Next
        If Copy_Data Then
            Dim Row As DataRow
            For Each Row In Source_Table.Rows
                Me.Rows.Add(Row.ItemArray)
            Next
        End If
    End Sub

    Public Overridable Sub Add_Column(ByVal Key As String)
        Me.Columns.Add(Key)
    End Sub

    Public Overridable Sub Add_Column(ByVal Data_Type As Type, ByVal Key As String)
        Me.Columns.Add(Key, Data_Type)
    End Sub

    Public Overridable Sub Add_Columns(ByVal ParamArray Keys() As String)
        Add_Columns(GetType(String), Keys)
    End Sub

    Public Overridable Sub Add_Columns(ByVal Data_Type As Type, ByVal ParamArray Keys() As String)
        For Each Key As String In Keys
            Me.Columns.Add(Key, Data_Type)
        Next
    End Sub

    Public Overridable Sub Add_Columns(ByVal table As DataTable)
        For Each Column As DataColumn In table.Columns
            Me.Columns.Add(Column.ColumnName, Column.DataType)
        Next
    End Sub

    Public Overridable Sub Add_Row(ByVal ParamArray Row() As Object)
        Me.Rows.Add(Row)
    End Sub

    Public Overridable Sub Add_Row(ByVal Row As ArrayList)
        Me.Rows.Add(Row.ToArray)
    End Sub

    ''' <summary>
    ''' A single String argument binds to this overload, not the ParamArray one, and is added as
    ''' one column value.
    ''' </summary>
    Public Overridable Sub Add_Row(ByVal Row As IEnumerable)
        If TypeOf Row Is String Then
            Me.Rows.Add(New Object() {Row})
            Return
        End If
        Dim Arr As New ArrayList
        For Each Obj As Object In Row
            Arr.Add(Obj)
        Next
        Me.Rows.Add(Arr.ToArray)
    End Sub

    Public Overridable Sub Add_Row(ByVal Row_Hash As Hashtable)
        Dim Row(Me.Columns.Count - 1) As Object
        Dim Index As Integer = 0
        For Each Column As DataColumn In Me.Columns
            ' Missing keys yield Nothing, and keys with no matching column are ignored. Lookup
            ' uses the Hashtable's own key comparison.
            Row(Index) = Row_Hash.Item(Column.ColumnName)
            Index += 1
        Next
        Me.Rows.Add(Row)
    End Sub

    Public Overridable Sub Add_Row(ByVal Data_Row As DataRow)
        Dim new_row As DataRow = NewRow()
        For Each Column As DataColumn In Me.Columns
            ' Columns absent from the source row keep this table's defaults; source columns with
            ' no match here are dropped.
            If Data_Row.Table.Columns.Contains(Column.ColumnName) Then new_row.Item(Column.ColumnName) = Data_Row.Item(Column.ColumnName)
        Next
        Me.Rows.Add(new_row)
    End Sub

    Public Overridable Sub Add_Rows(ByVal Source_Table As DataTable)
        For Each Row As DataRow In Source_Table.Rows
            Add_Row(Row)
        Next
    End Sub

    Public Overridable Sub Add_Rows(ByVal ParamArray Data_Rows() As DataRow)
        For Each Row As DataRow In Data_Rows
            Add_Row(Row)
        Next
    End Sub

End Class

''' <remarks>This is a simple convenience class for using mutexes.</remarks>
Public Class SimpleMutex

    Public Name As String
    Public Aquired As Boolean
    Private Mutex As System.Threading.Mutex

    Private Shared Simple_Mutexes As New Hashtable

    Public Sub New(ByVal Mutex_Name As String)
        ' Removing backslashes also removes any "Global\" or "Local\" namespace prefix, so
        ' "Global\App" becomes the session-local name "GlobalApp".
        Me.Name = Regex.Replace(Mutex_Name, "[:\\/]", "")
    End Sub

    ''' <summary>
    ''' Aquires the mutex.
    ''' </summary>
    ''' <param name="Timeout_In_Milliseconds">Number of milliseconds to wait before giving up. If zero (the default) then it won't wait at all. If -1 then it should wait indefinitely</param>
    ''' <returns></returns>
    Public Function Aquire(Optional ByVal Timeout_In_Milliseconds As Integer = 0) As Boolean
        ' Repeat calls while held return True without waiting again, from any thread, so one
        ' Release frees the mutex.
        If Me.Aquired Then Return True
        Try
            ' The mutex is created unowned; ownership comes only from WaitOne. A timeout of 0
            ' returns at once and -1 waits forever. Other negative values throw, and the exception
            ' is caught below.
            Me.Mutex = New System.Threading.Mutex(False, Me.Name)
            If Me.Mutex.WaitOne(Timeout_In_Milliseconds, False) Then
                Me.Aquired = True
            Else
                Me.Mutex = Nothing
            End If
        Catch ex As System.Threading.AbandonedMutexException
            Me.Aquired = True
        Catch ex As Exception
        End Try
        ' Every other exception leaves Aquired False, so the result is False.
        Return Me.Aquired
    End Function

    ''' <summary>
    ''' Aquires the mutex.
    ''' </summary>
    ''' <param name="Timeout">The TimeSpan to wait before giving up. If null (the default) then it won't wait at all. If TimeSpan.MaxValue then it should wait indefinitely</param>
    ''' <returns></returns>
    Public Function Aquire(ByVal Timeout As TimeSpan) As Boolean
        ' CInt rounds TotalMilliseconds to an Integer. Spans above Integer.MaxValue ms, about 24.8
        ' days, throw OverflowException here. TimeSpan.FromMilliseconds(-1) gives an infinite
        ' wait.
        Return Aquire(CInt(Timeout.TotalMilliseconds))
    End Function

    Public Sub Release()
        Me.Aquired = False
        If Me.Mutex IsNot Nothing Then
            ' ReleaseMutex must run on the thread that acquired the mutex, otherwise it throws
            ' ApplicationException; Aquired is already False by then.
            Me.Mutex.ReleaseMutex()
            Me.Mutex = Nothing
        End If
    End Sub

    Public Shared Function Aquire(ByVal Mutex_Name As String, Optional ByVal Timeout_In_Milliseconds As Integer = 0) As Boolean
        ' The registry is keyed by the name as given, before stripping, so "a:b" and "ab" are
        ' separate entries that share one system mutex. An entry stays after a failed attempt and
        ' is reused on the next call.
        If Simple_Mutexes.ContainsKey(Mutex_Name) Then
            Return DirectCast(Simple_Mutexes(Mutex_Name), SimpleMutex).Aquire(Timeout_In_Milliseconds)
        Else
            Dim Mutex As New SimpleMutex(Mutex_Name)
            Simple_Mutexes(Mutex_Name) = Mutex
            Return Mutex.Aquire(Timeout_In_Milliseconds)
        End If
    End Function

    Public Shared Function Aquire(ByVal Mutex_Name As String, ByVal Timeout As TimeSpan) As Boolean
        Return Aquire(Mutex_Name, CInt(Timeout.TotalMilliseconds))
    End Function

    Public Shared Sub Release(ByVal Mutex_Name As String)
        If Simple_Mutexes.ContainsKey(Mutex_Name) Then
            DirectCast(Simple_Mutexes(Mutex_Name), SimpleMutex).Release()
            ' Removed after release, so a later Aquire builds a fresh instance.
            Simple_Mutexes.Remove(Mutex_Name)
        End If
    End Sub

End Class
