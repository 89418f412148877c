' Does Revit's part for an add-in's start and no more: reads an .addin manifest, loads the assembly it names,
' creates the application class, calls OnStartup with the Revit stand-in's UIControlledApplication, and prints
' the result and the ribbon the add-in built.
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Autodesk.Revit.UI

Module Program
    Function Main(args As String()) As Integer
        ' The exit code is 2 for a wrong argument count. Otherwise it is 0, even when OnStartup
        ' fails.
        If args.Length <> 1 Then
            Console.WriteLine("usage: RevitHost <path to .addin manifest>")
            Return 2
        End If
        Dim manifest = Path.GetFullPath(args(0))
        ' The first AddIn element with Type "Application" is used. First throws when the manifest
        ' has none.
        Dim addIn = XDocument.Load(manifest).Root.Elements("AddIn").First(Function(a) CStr(a.Attribute("Type")) = "Application")
        ' The assembly path is resolved from the manifest's folder. Path.Combine keeps an absolute
        ' path in the manifest as it is.
        Dim assemblyPath = Path.Combine(Path.GetDirectoryName(manifest), addIn.Element("Assembly").Value)
        Dim className = addIn.Element("FullClassName").Value
        ' AddInId is preferred, with ClientId as the fallback. The ?.Value calls print empty text
        ' for missing elements.
        Dim id = If(addIn.Element("AddInId"), addIn.Element("ClientId"))
        Console.WriteLine("Add-in:   {0} (id {1}, vendor {2})", addIn.Element("Name")?.Value, id?.Value, addIn.Element("VendorId")?.Value)
        Console.WriteLine("Assembly: {0}", assemblyPath)
        Console.WriteLine("Class:    {0}", className)

        Dim uiapp As New UIApplication(New Autodesk.Revit.ApplicationServices.Application())
        ' This is set before the add-in is created, so code reading UIApplication.Current during
        ' OnStartup finds it.
        UIApplication.Current = uiapp
        Try
            ' GetType(…, True) throws if the class is absent, and the cast requires the class to
            ' implement IExternalApplication.
            Dim app = CType(Activator.CreateInstance(Assembly.LoadFrom(assemblyPath).GetType(className, True)), IExternalApplication)
            Console.WriteLine("OnStartup returned {0}", app.OnStartup(New UIControlledApplication(uiapp)))
        Catch ex As Exception
            Console.WriteLine("OnStartup stopped: {0}", Describe(ex))
        End Try
        PrintRibbon(uiapp)
        Return 0
    End Function

    ' Names the assembly that could not be loaded (here WPF's, which Mono lacks), else the exception.
    Function Describe(ex As Exception) As String
        ' This unwraps reflection and static-initializer wrappers to reach the underlying cause.
        While (TypeOf ex Is TargetInvocationException OrElse TypeOf ex Is TypeInitializationException) AndAlso ex.InnerException IsNot Nothing
            ex = ex.InnerException
        End While
        Dim name = TryCast(ex, FileNotFoundException)?.FileName
        ' Without a FileNotFoundException, the name quoted in the message is used. Groups(1).Value
        ' is "" when nothing matches.
        If name Is Nothing Then name = Regex.Match(ex.Message, "assembly '([^']+)'").Groups(1).Value
        Dim detail = ex.GetType().Name & ": " & ex.Message
        If name = "" Then Return detail
        ' Only the simple name before the first comma is kept, so "Name, Culture=neutral" prints
        ' as "Name".
        Return "assembly " & name.Split(","c)(0) & " could not be loaded" & vbLf & "  (" & detail & ")"
    End Function

    Sub PrintRibbon(uiapp As UIApplication)
        Console.WriteLine("Ribbon:")
        Dim count = 0
        For Each tabName In uiapp.RibbonTabNames
            For Each panel In uiapp.GetRibbonPanels(tabName)
                Console.WriteLine("  tab ""{0}"", panel ""{1}""", tabName, panel.Name)
                For Each item In panel.GetItems()
                    PrintItem(item, "    ")
                    count += 1
                Next
            Next
        Next
        ' The count includes only items placed directly on panels, not pulldown members.
        If count = 0 Then Console.WriteLine("  (no buttons recorded)")
    End Sub

    Sub PrintItem(item As RibbonItem, indent As String)
        Dim button = TryCast(item, PushButton)
        ' Push buttons also show the class they run.
        Console.WriteLine("{0}{1}{2}", indent, item.Name, If(button Is Nothing, "", " -> " & button.ClassName))
        Dim pulldown = TryCast(item, PulldownButton)
        If pulldown Is Nothing Then Return
        ' Pulldown members are printed recursively, each level indented two more spaces.
        For Each b In pulldown.GetItems()
            PrintItem(b, indent & "  ")
        Next
    End Sub
End Module
