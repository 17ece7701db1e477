Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Text
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Globalization

''' <summary>
''' Wraps both ResourceManager lookups and manifest resource streams for one source assembly.
''' </summary>
Public Class EasyResource

    Private _Resource_Manager As ResourceManager
    Private _Source_Assembly As Assembly
    Private _Source_Namespace As String

    Private Log As New Logger

    ''' <summary>
    ''' Get the resource manager for the assembly passed to the constructor
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Resource_Manager() As ResourceManager
        Get
            ' Created on first use, so an instance used only for embedded streams never builds
            ' a ResourceManager. It reads <namespace>.Resources, as My.Resources does.
            If _Resource_Manager Is Nothing Then _Resource_Manager = New ResourceManager(Embed_Name("Resources"), Source_Assembly)
            Return _Resource_Manager
        End Get
    End Property


    Public ReadOnly Property Source_Assembly() As Assembly
        Get
            Return _Source_Assembly
        End Get
    End Property


    Public ReadOnly Property Source_Namespace() As String
        Get
            Return _Source_Namespace
        End Get
    End Property


    ''' <summary>
    ''' Get the FileInfo for the file containing the source assembly
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Source_Assembly_File_Info() As IO.FileInfo
        Get
            Try
                ' Any failure here, such as an assembly with no file location, is rethrown as
                ' ApplicationException naming the assembly and its location.
                Return New IO.FileInfo(Source_Assembly.Location)
            Catch ex As System.Exception
                Throw New ApplicationException("could not get file info for assembly " & Source_Assembly.FullName & " locatted at " & Source_Assembly.Location)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Open the resource in the assembly that called this method
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Source_Namespace is left Nothing on this path. Embed_Name then prefixes a relative name
        ' with the assembly's name as its default namespace.
        MyClass.New(MiscUtils.Caller())
    End Sub

    ''' <summary>
    ''' Open the resources in the passed assembly using its default namespace
    ''' </summary>
    ''' <param name="Source_Assembly"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Source_Assembly As Assembly)
        Me._Source_Assembly = Source_Assembly
    End Sub

    ''' <summary>
    ''' Open the resource in the assembly with the passed namespace prefix
    ''' (e.g., the top-level project or module namespace)
    ''' </summary>
    ''' <param name="Source_Assembly"></param>
    ''' <param name="Source_Namespace"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Source_Assembly As Assembly, ByVal Source_Namespace As String)
        Me._Source_Assembly = Source_Assembly
        Me._Source_Namespace = Source_Namespace
    End Sub

    ''' <summary>
    ''' Open the specified assembly using its default namespace
    ''' </summary>
    ''' <param name="Source_Short_Assembly_Name"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Source_Short_Assembly_Name As String)
        ' LoadWithPartialName returns Nothing when no assembly matches, leaving
        ' Source_Assembly Nothing. The first lookup through it then fails.
        Me._Source_Assembly = System.Reflection.Assembly.LoadWithPartialName(Source_Short_Assembly_Name)
    End Sub

    ''' <summary>
    ''' Open the resource in the specified assembly with the passed namespace prefix
    ''' (e.g., the top-level project or module namespace)
    ''' </summary>
    ''' <param name="Source_Short_Assembly_Name">Open EasyResource's in this assembly</param>
    ''' <param name="Source_Namespace">Prefix for resources in the assembly</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Source_Short_Assembly_Name As String, ByVal Source_Namespace As String)
        MyClass.New(System.Reflection.Assembly.LoadWithPartialName(Source_Short_Assembly_Name), Source_Namespace)
    End Sub

    ''' <summary>
    ''' Open the resource for the specified class, its namespace and assembly
    ''' </summary>
    ''' <param name="Source_Class"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Source_Class As Type)
        ' Uses the assembly that defines Source_Class, and the class's namespace as the prefix
        ' for relative embedded names. A type in the global namespace gives Nothing here.
        Me.New(System.Reflection.Assembly.GetAssembly(Source_Class), Source_Class.Namespace)
    End Sub

    ''' <summary>
    ''' Get the specified object from the Resource_Manager
    ''' </summary>
    ''' <param name="Obj_Name">Name of the resource object to fetch</param>
    ''' <param name="Culture_Info">Optionally specify a given culture to get the object for. 
    ''' If none is passed uses invariant culture.
    ''' (for backwards compatibility)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RM_Object(ByVal Obj_Name As String, Optional ByVal Culture_Info As CultureInfo = Nothing) As Object
        ' A Nothing culture becomes InvariantCulture, so the current UI culture is not
        ' consulted unless one is passed in.
        Return Resource_Manager.GetObject(Obj_Name, Culture(Culture_Info))
    End Function

    ''' <summary>
    ''' Get the specified string from the ResourceManager 
    ''' </summary>
    ''' <param name="String_Name">Name of the string in the source assembly/namespace</param>
    ''' <param name="Culture_Info">Optionally specify a given culture to get the object for. 
    ''' If none is passed uses invariant culture.
    ''' (for backwards compatibility)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RM_String(ByVal String_Name As String, Optional ByVal Culture_Info As CultureInfo = Nothing) As String
        Return Resource_Manager.GetString(String_Name, Culture(Culture_Info))
    End Function

    ''' <summary>
    ''' Get the specified image from this.Resource_Manager
    ''' </summary>
    ''' <param name="Image_Name">Name of the image in the resource manager of the source assembly</param>
    ''' <param name="Culture_Info">Optionally specify a given culture to get the object for. 
    ''' If none is passed uses invariant culture.
    ''' (for backwards compatibility)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RM_Image(ByVal Image_Name As String, Optional ByVal Culture_Info As CultureInfo = Nothing) As Image
        ' DirectCast throws InvalidCastException if the resource is not an Image. A missing
        ' resource passes through as Nothing.
        Return DirectCast(RM_Object(Image_Name, Culture_Info), Image)
    End Function

    ''' <summary>
    ''' Embed_Stream finds the stream for the specified resource 
    ''' 
    '''     Resource in assembly's namespace accessed as Namespace/Name
    ''' </summary>
    ''' <param name="Name">the name of the resource to be loaded
    ''' </param>
    ''' <param name="Name_Is_Relative">
    '''     if the passed name is relative to the namespace of the class
    '''     Embed_Name() is called to locate the resource accordingly
    '''</param>
    ''' <returns>the stream for the resource you are trying to access in source_assembly </returns>
    ''' <remarks></remarks>
    Public Function Embed_Stream(ByVal Name As String, ByVal Name_Is_Relative As Boolean) As Stream
        ' Manifest resource names are case-sensitive, so a relative name must match the
        ' embedded file's casing.
        If Name_Is_Relative Then Name = Embed_Name(Name)
        Log.Debug("Trying to load resource {} from {}", Name, Source_Assembly.FullName)
        Dim Input_Stream = Source_Assembly.GetManifestResourceStream(Name)
        ' GetManifestResourceStream signals a missing resource by returning Nothing. It is
        ' turned into an exception here, so callers never receive Nothing.
        If Input_Stream Is Nothing Then Throw New ApplicationException("resource '" & Name & "' in assembly '" & Source_Assembly.FullName & "' not found")
        Return Input_Stream
    End Function

    ''' <summary>
    ''' find the image in this assembly with the given name
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="Name_Is_Relative"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Embed_Image(ByVal Name As String, ByVal Name_Is_Relative As Boolean) As Image
        ' GDI+ needs the source stream to stay open for the image's lifetime, so the stream is
        ' not closed here.
        Return Image.FromStream(Embed_Stream(Name, Name_Is_Relative))
    End Function

    ''' <summary>
    ''' Embed_String returns a string from the embeded resource name in the 
    ''' assembly at the given embed name string location. 
    ''' </summary>
    ''' <param name="Name">name of resource to load</param>
    ''' <param name="Name_Is_Relative">whether or not the name is relative to the 
    ''' namespace of the assembly</param>
    ''' <returns>a string from the embeded resource name in the assembly at the 
    ''' given embed name string location.</returns>
    ''' <remarks></remarks>
    Public Function Embed_String(ByVal Name As String, ByVal Name_Is_Relative As Boolean) As String
        ' Slurp_Stream closes the stream. The text is decoded as UTF-8.
        Return FileUtils.Slurp_Stream(Embed_Stream(Name, Name_Is_Relative), Encoding.UTF8)
    End Function

    ''' <summary>
    ''' Embed_Name converts the path format to namespace format
    ''' so it can be loaded using the assembly.GetManifestResourceStream() method
    ''' </summary>
    ''' <param name="Base_Name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Embed_Name(ByVal Base_Name As String) As String
        'in this assembly namespace path
        Base_Name = Regex.Replace(Base_Name, "/", ".")
        ' Only forward slashes are converted. Namespace "App" with "Images/logo.png" gives
        ' "App.Images.logo.png".
        Return If(Source_Namespace, Source_Assembly.GetName().Name) & "." & Base_Name
    End Function

    ''' <summary>
    ''' Returns CultureInfo.InvariantCulture if the given Culture_Info is null
    ''' </summary>
    ''' <param name="Culture_Info"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Culture(ByVal Culture_Info As CultureInfo) As CultureInfo

        ' Keeps the culture the caller passed; falls back to invariant only for Nothing.
        Return If(Culture_Info Is Nothing, System.Globalization.CultureInfo.InvariantCulture, Culture_Info)
    End Function

    Public Class AssemblyFileInfo
        Public Modified, Created, Accessed As DateTime
        Public Pathname As String
    End Class
End Class
