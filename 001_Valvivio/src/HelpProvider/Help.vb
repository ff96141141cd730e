' Provides F1 help for the whole UI through the attached properties Filename and Keyword. The
' shared constructor registers a class-level ApplicationCommands.Help binding on FrameworkElement,
' so pressing the help key on any element is routed to CanExecute and Executed here. Executed
' climbs from the element that raised the command to the nearest Keyword and opens that topic in
' AuroraClient.chm. When no keyword is found, it opens the help file's default page.
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Media

Namespace HelpProvider
Public NotInheritable Class Help
    Public Shared ReadOnly FilenameProperty As DependencyProperty = DependencyProperty.RegisterAttached("Filename",
                                                                                                         GetType(String),
                                                                                                         GetType(Help))

    Public Shared ReadOnly KeywordProperty As DependencyProperty = DependencyProperty.RegisterAttached("Keyword",
                                                                                                        GetType(String),
                                                                                                        GetType(Help))

    ''' <summary>
    ''' Runs once, before first use of any shared member such as the property fields read by XAML;
    ''' the binding then covers every FrameworkElement and subclass.
    ''' </summary>
    Shared Sub New()
        CommandManager.RegisterClassCommandBinding(GetType(FrameworkElement),
                    New CommandBinding(ApplicationCommands.Help, AddressOf Executed, AddressOf CanExecute))
    End Sub

    Public Sub New()

    End Sub

    Public Shared Function GetFilename(ByVal d As DependencyObject) As String
        Return DirectCast(d.GetValue(FilenameProperty), String)
    End Function

    Public Shared Sub SetFilename(ByVal d As DependencyObject, ByVal value As String)
        d.SetValue(FilenameProperty, value)
    End Sub

    ''' <summary>
    ''' Climbs the visual tree (the logical tree for content elements) to the nearest element with
    ''' a Keyword. VB's &lt;&gt; treats an empty string like Nothing, so an empty Keyword keeps
    ''' climbing. Returns Nothing when no ancestor has one.
    ''' </summary>
    Public Shared Function GetKeyword(ByVal d As DependencyObject) As String
        Dim helptxt As String = Nothing

        While Not d Is Nothing

            ' The keyword is read at each step, so a value set on a container covers all
            ' descendants that set none.
            helptxt = DirectCast(d.GetValue(KeywordProperty), String)

            If helptxt <> Nothing Then Exit While

            If TypeOf d Is Visual OrElse TypeOf d Is System.Windows.Media.Media3D.Visual3D Then
                d = VisualTreeHelper.GetParent(d)
            Else
                d = LogicalTreeHelper.GetParent(d)
            End If
        End While

        Return helptxt
    End Function

    Public Shared Sub SetKeyword(ByVal d As DependencyObject, ByVal value As String)
        d.SetValue(KeywordProperty, value)
    End Sub

    Private Shared Sub CanExecute(ByVal sender As Object, ByVal args As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim target As FrameworkElement = TryCast(sender, FrameworkElement)

        ' Only the sender's type decides the result: the file name is a non-empty literal, so Help
        ' is enabled for every FrameworkElement sender.
        If target IsNot Nothing Then
            Dim filename As String = "AuroraClient.chm"

            If Not String.IsNullOrEmpty(filename) Then args.CanExecute = True
        End If
    End Sub
    Private Shared Sub Executed(ByVal sender As Object, ByVal args As System.Windows.Input.ExecutedRoutedEventArgs)
        ' OriginalSource is the innermost element that raised the command; if it is not a
        ' DependencyObject, obj is Nothing, GetKeyword returns Nothing and the default help page
        ' opens.
        Dim obj As DependencyObject = TryCast(args.OriginalSource, DependencyObject)
        Dim keyword As String = Help.GetKeyword(obj)
        Try

            If Not String.IsNullOrEmpty(keyword) Then
                System.Windows.Forms.Help.ShowHelp(Nothing, "AuroraClient.chm", System.Windows.Forms.HelpNavigator.Topic, keyword)
            Else
                System.Windows.Forms.Help.ShowHelp(Nothing, "AuroraClient.chm")
            End If
        Catch ex As Exception
            ' Any failure while opening the help file shows the localized HelpFileNotFound text,
            ' captioned with the assembly title.
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("HelpFileNotFound", Nothing)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
End Class
End Namespace
