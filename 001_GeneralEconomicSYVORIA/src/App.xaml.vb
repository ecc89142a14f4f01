''' <summary>
''' StartupUri in App.xaml picks the first window, MainWindow.
''' </summary>
Class Application

    ' Уведомления о событиях приложения, например Startup, Exit и DispatcherUnhandledException
    ' можно обрабатывать в этом файле
End Class
