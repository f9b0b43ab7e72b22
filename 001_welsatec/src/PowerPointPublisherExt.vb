' Describes the PowerPoint and Publisher hosts and their type libraries. PowerPointApplicationExt
' finds the running PowerPoint, first through the accessible object behind its main window and
' then through GetObject. It lists member names of the code presentation's collections, such as
' its slides, and classifies a project as add-in or template by file extension. It also reads live
' property values for objects named in code through late-bound reflection. The two library classes
' only hold fixed class, member and GUID data, whose SetDefault answers only when their own
' application is the current host. Connect.ApplicationHwnd is shared state, cached after the first
' PowerPoint lookup.
Option Compare Text
Imports Microsoft.Vbe.Interop
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Friend Class PowerPointApplicationExt
    Inherits ApplicationExt

    Friend Overrides Property ActiveObjects As List(Of String)

    Sub New()
        ' Names that GetPropertyValue reads directly as properties of Application, before it falls
        ' back to looking for a Set line.
        ActiveObjects = New List(Of String) From {"ActivePresentation", ActiveWindow}

        IsOfficePart = True

        Name = "PowerPoint"
        DocumentName = "Presentation"
        ActiveDocument = "Active" & DocumentName
        ThisDocument = ActiveDocument
        ' Under test no running PowerPoint is reached, so this class assigns no Application and
        ' loads class info from the library description instead.
        If welsatec.CodeContext.ExecutedFromTest Then
            welsatec.CodeContext.Office.LibraryExts(Name).LoadClassesInfo()
        Else
            Application = GetPowerpointApplication()
            If Application IsNot Nothing Then
                ' These host settings are applied only when a running PowerPoint was found, so
                ' with no application the document node name keeps its unformatted value and
                ' DocumentCollection stays unset.
                CodeExplorerDocumentNodeName = String.Format(CodeExplorerDocumentNodeName, Name)
                HourglassEnabled = False
                DocumentCollection = Application.Presentations
                RibbonApplication = Application
            End If
        End If
    End Sub

    ''' <summary>
    ''' Names of the slides of the code presentation, in index order; empty when there is no
    ''' application or the lookup fails.
    ''' </summary>
    Function Slides() As List(Of String)
        Return GetPresenationMembers("Slides")
    End Function


#Region "Application PowerPoint application"
    ''' <summary>
    ''' The accessibility path is tried first; only when it yields Nothing is GetObject used. If
    ''' GetObject also fails, the error is reported and Nothing is returned, so callers must handle
    ''' a missing application.
    ''' </summary>
    Private Function GetPowerpointApplication() As Object
        Dim app = GetPowerPointFromAccessible
        If app Is Nothing Then
            Try
                app = GetObject(, "Powerpoint.Application")
            Catch ex As Exception
                Helper.ReportError(ex, "There was an error in WelsaTec. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
            End Try
        End If
        Return app
    End Function


    ''' <summary>
    ''' Reaches PowerPoint through its window tree: the frame of class "PPTFrameClass", then
    ''' MDIClient, then mdiClass, with one more level (paneClassDC) when oldVersion is True.
    ''' AccessibleObjectFromWindow returns a late-bound object whose Application property is the
    ''' result. Any exception is swallowed and leaves the result Nothing.
    ''' </summary>
    Private Function GetPowerPointFromAccessible(Optional oldVersion As Boolean = False) As Object
        Dim wbk As Object = Nothing
        Try
            Dim riid = New Guid("00020400-0000-0000-C000-000000000046")
            ' The application window handle is cached in Connect.ApplicationHwnd, so the
            ' command-bar control is executed and the foreground window read only while that
            ' handle is still zero.
            If Connect.ApplicationHwnd = IntPtr.Zero Then
                CodeContext.CurrentVBE.CommandBars.FindControl(, 106).Execute()
                Connect.ApplicationHwnd = Helper.GetForegroundWindow
                ' Pending messages are processed so the switch to the application window completes
                ' before focus is handed back to the VBE main window.
                System.Windows.Forms.Application.DoEvents()
                Helper.SetForegroundWindow(New IntPtr(CodeContext.CurrentVBE.MainWindow.HWnd))
            End If

            If Helper.ClassName(Connect.ApplicationHwnd) = "PPTFrameClass" Then
                Dim hwndParent As IntPtr = Helper.FindWindowEx(Connect.ApplicationHwnd, 0&, "MDIClient", vbNullString)
                hwndParent = Helper.FindWindowEx(hwndParent, 0&, "mdiClass", vbNullString)
                Dim hwndChild As IntPtr = hwndParent
                If oldVersion Then hwndChild = Helper.FindWindowEx(hwndParent, 0&, "paneClassDC", vbNullString)
                Dim ret As Object = Nothing
                Dim result = Helper.AccessibleObjectFromWindow(hwndChild, -16, riid, ret)
                ' ret is late bound; only a non-Nothing accessible object is asked for its
                ' Application.
                If ret IsNot Nothing Then wbk = ret.Application
            End If
        Catch
        End Try
        ' One retry with the deeper window path; the retry passes oldVersion = True, so it cannot
        ' recurse again.
        If wbk Is Nothing AndAlso Not oldVersion Then
            wbk = GetPowerPointFromAccessible(True)
        End If
        Return wbk
    End Function
#End Region

    ''' <summary>
    ''' Every document component is reported as "Slide" and all other components, or Nothing, as an
    ''' empty string; isTemplate is left as the caller passed it.
    ''' </summary>
    Friend Overrides Function GetVBComponentDocumentType(vbComp As VBComponent, Optional ByRef isTemplate As Boolean = False) As String
        Dim type = String.Empty
        If vbComp IsNot Nothing Then
            If vbComp.Type = vbext_ComponentType.vbext_ct_Document Then
                'collection = Slides -> vbComp = ThisPresentation
                type = "Slide"
            End If
        End If
        Return type
    End Function


    ''' <summary>
    ''' With no presentation given, the code document is used when an application exists. The result
    ''' is the list from GetPowerPointObjectMembers, or empty when nothing is reached.
    ''' OfficeObjectsCollect runs in every case through Finally.
    ''' </summary>
    Friend Function GetPresenationMembers(memberCollectionName As String, Optional presentation As Object = Nothing) As List(Of String)
        Dim members As New List(Of String)
        Try
            If presentation Is Nothing AndAlso Application IsNot Nothing Then
                presentation = GetCodeDocument()
            End If
            If presentation IsNot Nothing Then
                members = GetPowerPointObjectMembers(presentation, memberCollectionName)
            End If
        Catch ex As Exception

        Finally
            OfficeObjectsCollect()
        End Try
        Return members
    End Function

    ''' <summary>
    ''' Reads the named collection property, then its Count, then items 1 to Count, because COM
    ''' collections are indexed from 1. Each item's Name is appended when not Nothing; a
    ''' presentation with three slides gives three names in index order. An exception ends the loop
    ''' but keeps the names already added.
    ''' </summary>
    Private Function GetPowerPointObjectMembers(powerPointObject As Object, memberCollectionName As String) As List(Of String)
        Dim newMembers As New List(Of String)
        Try
            If powerPointObject IsNot Nothing Then
                Dim collection = powerPointObject.GetType().InvokeMember(memberCollectionName, BindingFlags.GetProperty, Nothing, powerPointObject, Nothing)
                If collection IsNot Nothing Then
                    Dim count As Integer = collection.GetType().InvokeMember("Count", BindingFlags.GetProperty, Nothing, collection, Nothing)
                    If count > 0 Then
                        For i = 1 To count
                            Dim args() As Object = {i}
                            Dim objectMember = Nothing
                            Try
                                objectMember = collection.GetType().InvokeMember("Item", BindingFlags.GetProperty, Nothing, collection, args)
                            Catch ex As Exception
                            End Try
                            ' Item is tried as a property first; when that throws or returns
                            ' Nothing it is invoked as a method. A failure here ends the whole
                            ' loop through the outer Catch.
                            If objectMember Is Nothing Then
                                objectMember = collection.GetType().InvokeMember("Item", BindingFlags.InvokeMethod, Nothing, collection, args)
                            End If
                            If objectMember IsNot Nothing Then
                                Dim memberName As String = objectMember.GetType().InvokeMember("Name", BindingFlags.GetProperty, Nothing, objectMember, Nothing)
                                If memberName IsNot Nothing Then newMembers.Add(memberName)
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception

        Finally
            OfficeObjectsCollect()
        End Try

        Return newMembers
    End Function

    Friend Overrides Function DocumentIsAddIn(project As VBProject) As Boolean
        Try
            ' The extension is lowercased and matched by prefix, so ".ppa" and ".ppam" both count
            ' as an add-in; any exception while reading the file name gives False.
            Dim extension = Path.GetExtension(project.FileName).ToLower
            If extension.StartsWith(".ppa") Then
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

    Friend Overrides Function DocumentIsTemplate(project As VBProject) As Boolean
        Try
            Dim extension = Path.GetExtension(project.FileName).ToLower
            ' Prefix match: ".pot", ".potx" and ".potm" all count as templates.
            If extension.StartsWith(".pot") Then
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Resolves objectName to a live object, then reads prop.Name from it, passing argValue as the
    ''' single argument when there is one. The branches are: the root class itself, a dotted path
    ''' from the root, a module name or "Me", an active object, or a variable set in the current
    ''' procedure. A found value is turned into text by Value2String; every failure gives Nothing.
    ''' </summary>
    Friend Overrides Function GetPropertyValue(objectName As String, objectType As String, prop As Procedure, Optional argumentValue As Tuple(Of String, String) = Nothing) As String
        Dim propertyValue As Object = Nothing
        Dim argValue = GetArgumentValue(prop, argumentValue)

        Dim docObject As Object = Nothing
        Dim collection As Object = Nothing
        Dim collectionItem As Object = Nothing

        Try
            If Application Is Nothing Then Return Nothing
            If objectName = RootClassName Then
                ''if property belongs to Application, use the Name of the property as objectname
                If argValue IsNot Nothing Then
                    Dim parameters() As Object = {argValue}
                    propertyValue = Application.GetType().InvokeMember(prop.Name, BindingFlags.GetProperty, Nothing, Application, parameters)
                Else
                    propertyValue = Application.GetType().InvokeMember(prop.Name, BindingFlags.GetProperty, Nothing, Application, Nothing)
                End If
            ElseIf objectName.StartsWith(RootClassName & ".") Then
                '/// properties of members of the Application object
                '/// usually a Window object, Workbook object, Selection or ActiveCell or 
                Dim names = objectName.Split("."c)
                docObject = Application
                For i = 1 To names.Length - 1
                    Try
                        docObject = docObject.GetType().InvokeMember(names(i), BindingFlags.GetProperty, Nothing, docObject, Nothing)
                    Catch
                        Return Nothing
                    End Try
                Next
                If docObject IsNot Nothing Then
                    Try
                        If argValue IsNot Nothing Then
                            Dim parameters() As Object = {argValue}
                            propertyValue = docObject.GetType().InvokeMember(prop.Name, BindingFlags.GetProperty, Nothing, docObject, parameters)
                        Else
                            propertyValue = docObject.GetType().InvokeMember(prop.Name, BindingFlags.GetProperty, Nothing, docObject, Nothing)
                        End If
                    Catch
                        Return Nothing
                    End Try
                End If

            ElseIf CodeContext.FirstClassCitizens.List.Any(Function(f) f.Name = objectName) OrElse objectName = "Me" Then
                ''Collections ie Slides, Workbooks
                docObject = GetCodeDocument()
                If docObject IsNot Nothing Then
                    Dim [lib] = welsatec.CodeContext.Office.ThisApplication.GetClass(objectType)
                    If [lib] IsNot Nothing Then
                        If [lib].Collections.Count > 0 Then
                            If objectName = "Me" Then
                                Try
                                    ' "Me" is replaced by the name of the module in the active
                                    ' code pane; if that can't be read, Nothing is returned.
                                    objectName = CodeContext.CurrentVBE.ActiveCodePane.CodeModule.Parent.Name
                                Catch
                                    Return propertyValue
                                End Try
                                ''Name property is CodeName, ex 'Tabelle1'
                            End If
                            ' Only the Slide type fills the collection. For a slide, the
                            ' component's "Name" property supplies the key under which it is
                            ' looked up in Slides. Other types leave collection Nothing, so no
                            ' value is read.
                            If objectType = "Slide" Then
                                objectName = CodeContext.CurrentVBE.ActiveVBProject.VBComponents.Item(objectName).Properties.Item("Name").Value
                                Try
                                    collection = docObject.GetType().InvokeMember("Slides", BindingFlags.GetProperty, Nothing, docObject, Nothing)
                                Catch
                                End Try
                            End If

                            If collection IsNot Nothing AndAlso objectName IsNot Nothing Then
                                Try
                                    Dim args() As Object = {objectName}
                                    ' The item is looked up by name, invoking Item as a method; a
                                    ' failure leaves collectionItem Nothing and the property
                                    ' unread.
                                    collectionItem = collection.GetType().InvokeMember("Item", BindingFlags.InvokeMethod, Nothing, collection, args)
                                Catch
                                End Try
                                If collectionItem IsNot Nothing Then
                                    If argValue IsNot Nothing Then
                                        Dim parameters() As Object = {argValue}
                                        propertyValue = collectionItem.GetType().InvokeMember(prop.Name, BindingFlags.GetProperty, Nothing, collectionItem, parameters)
                                    Else
                                        propertyValue = collectionItem.GetType().InvokeMember(prop.Name, BindingFlags.GetProperty, Nothing, collectionItem, Nothing)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf ActiveObjects.Contains(objectName) Then
                If Application IsNot Nothing Then
                    ' The active object is a property of Application with the same name, for
                    ' example ActivePresentation; its property is read by GetObjectPropertyValue.
                    collectionItem = Application.GetType().InvokeMember(objectName, BindingFlags.GetProperty, Nothing, Application, Nothing)
                    propertyValue = GetObjectPropertyValue(collectionItem, prop.Name, argValue)
                End If
            Else
                'Step 2
                ' b. local variables of a 'Set objectVariable = ...' code line
                If CodeContext.CursorPosition.CursorPositionInModule = CodeContext.cpimCursorPositionInModule.cpimInsideProcedure Then
                    ' The Set line is searched only when the cursor is inside a procedure.
                    ' Otherwise collectionItem stays Nothing when it is passed to
                    ' GetObjectPropertyValue.
                    Dim exisitingVariables = CodeBuilderHelper.GetExistingVariables(False)
                    If exisitingVariables IsNot Nothing Then
                        'the variables list contains all levels of variables from the module, including the local variables
                        'the call GetClassVariablesAboveCurrentLine keeps only the Module level variables and the variables defined by code
                        Dim classVariablesList = CodeContext.GetClassVariablesAboveCurrentLine(exisitingVariables)
                        Dim sourceCode As String = Nothing
                        collectionItem = GetObjectFromSetLine(objectName, classVariablesList, sourceCode)
                    End If
                End If
                propertyValue = GetObjectPropertyValue(collectionItem, prop.Name, argValue)
            End If

            If propertyValue IsNot Nothing Then
                Return Value2String(propertyValue, prop.ReturnType, Me.Name)
            End If
        Catch ex As Exception
        Finally
            ' Finally runs even after the Returns inside Try, so the COM objects obtained here are
            ' released on every path.
            If collectionItem IsNot Nothing Then
                Helper.MarshalReleaseComObject(collectionItem)
            End If
            If collection IsNot Nothing Then
                Helper.MarshalReleaseComObject(collection)
            End If
            If docObject IsNot Nothing Then
                Helper.MarshalReleaseComObject(docObject)
            End If
        End Try

        Return Nothing
    End Function

End Class

''' <summary>
''' Fixed description of the PowerPoint type library; the constants are class and member names used
''' as keys in the tables below.
''' </summary>
Friend Class PowerPointLibraryExt
    Inherits ApplicationExt

    Friend Const LibName As String = "PowerPoint"
    Friend Const cPresentation As String = "Presentation"
    Friend Const cPresentations As String = "Presentations" 'app collection
    Friend Const cActivePresentation As String = "ActivePresentation" 'variable of type Presentation
    Friend Const cSlide As String = "Slide"
    Friend Const cSlides As String = "Slides"
    Friend Const cShape As String = "Shape"
    Friend Const cShapes As String = "Shapes"
    Friend Const cShapeRange As String = "ShapeRange"
    Friend Const cDefaultShape As String = "DefaultShape"
    Friend Const cChildShapeRange As String = "ChildShapeRange"
    Friend Const cDocumentWindow As String = "DocumentWindow"
    Friend Const cActiveWindow As String = "ActiveWindow" 'property of app
    Friend Const cWindows As String = "Windows" 'property of app and of Presentation class

    Sub New()
        ClassStrings = New Dictionary(Of String, String) From {
            {"Application", LibName & ".Application"}
            }
        Name = LibName

        TopLevelClasses = New List(Of String) From {"Application", cPresentation, cSlide, cShape, cDocumentWindow}
        CommonObjectVariableTypes = New List(Of String) From {cPresentation, cSlide, cShape}

        GUID = "{91493440-5A91-11CF-8700-00AA0060263B}"

        ConstantsEnum = New List(Of String) From {"XlConstants"}

        ' For each class, the members offered at top level; for example, a Slide offers Shape and
        ' Shapes.
        TopLevelProcedures = New Dictionary(Of String, List(Of String)) From {
                {"Application", New List(Of String) From {cActivePresentation, cPresentations, cActiveWindow, cWindows}},
                {cPresentation, New List(Of String) From {cSlides, cWindows}},
                {cSlide, New List(Of String) From {cShape, cShapes}},
                {"Selection", New List(Of String) From {cShapeRange, cChildShapeRange, cShapes}},
                {cDocumentWindow, New List(Of String) From {cPresentation}}
                }

        ' Collections proposed for For Each loops: Slides under ActivePresentation and Shapes
        ' under Selection.
        TopForEachCollections = New Dictionary(Of String, List(Of String)) From {
                    {cActivePresentation, New List(Of String) From {cSlides}},
                    {"Selection", New List(Of String) From {cShapes}}
                }
    End Sub

    ''Library definition
    Friend Overrides Property ClassStrings As Dictionary(Of String, String)
    Friend Overrides Property [Name] As String

    Friend Overrides Property TopLevelClasses As List(Of String)
    Friend Overrides Property CommonObjectVariableTypes As List(Of String)
    Friend Overrides Property [GUID] As String
    Friend Overrides Property ConstantsEnum As List(Of String)
    Friend Overrides Property TopLevelProcedures As Dictionary(Of String, List(Of String))
    Friend Overrides Property TopForEachCollections As Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Defers to the base only when the current host is PowerPoint; for any other host the result
    ''' is Nothing.
    ''' </summary>
    Friend Overrides Function SetDefault(className As String) As String
        Dim classs As String = Nothing
        If welsatec.CodeContext.Office.ThisApplication.Name = Name Then
            classs = MyBase.SetDefault(className)
        End If
        'not implemented in this library
        If String.IsNullOrEmpty(classs) Then

        End If
        Return classs
    End Function

End Class

''' <summary>
''' Publisher host; unlike PowerPoint it has no test branch, and its Documents collection is the
''' document collection once an application is found.
''' </summary>
Friend Class PublisherApplicationExt
    Inherits ApplicationExt
    Sub New()
        IsOfficePart = True
        Name = "Publisher"
        DocumentName = "Document"
        ActiveDocument = "Active" & DocumentName
        ThisDocument = ActiveDocument
        Application = GetApplication()
        If Application IsNot Nothing Then
            CodeExplorerDocumentNodeName = String.Format(CodeExplorerDocumentNodeName, Name)
            DocumentCollection = Application.Documents
            RibbonApplication = Application
        End If
    End Sub

End Class

''' <summary>
''' Fixed description of the Publisher type library: its root class string, top-level classes and
''' GUID.
''' </summary>
Friend Class PublisherLibraryExt
    Inherits ApplicationExt

    Friend Const LibName As String = "Publisher"

    Sub New()
        ClassStrings = New Dictionary(Of String, String) From {
            {"Application", LibName & ".Application"}
            }
        Name = LibName

        TopLevelClasses = New List(Of String) From {"Application", "Page", "Document", "Selection", Window}
        GUID = "{0002123C-0000-0000-C000-000000000046}"
    End Sub

    ''Library definition
    Friend Overrides Property ClassStrings As Dictionary(Of String, String)
    Friend Overrides Property [Name] As String

    Friend Overrides Property TopLevelClasses As List(Of String)
    Friend Overrides Property [GUID] As String

    Friend Overrides Function SetDefault(className As String) As String
        Dim classs As String = Nothing
        ' Answers only when the current host is Publisher and className is the host's document
        ' name or Window; otherwise it returns Nothing, so "Page", for example, gives Nothing.
        If welsatec.CodeContext.Office.ThisApplication.Name = Name AndAlso (className = welsatec.CodeContext.Office.ThisApplication.DocumentName OrElse className = Window) Then
            classs = MyBase.SetDefault(className)
        End If
        Return classs
    End Function

End Class
