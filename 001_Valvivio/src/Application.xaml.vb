''' <summary>
''' The program's start. Application.xaml opens MainWindow (StartupUri) and holds the
''' application-wide resources it and the pages look up: MainWindowVM, HealthProblems and the
''' merged StylesDictionary.
''' </summary>
Class Application

End Class
