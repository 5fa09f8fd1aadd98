' Stand-in for the maker's GaldeLio.Common5 library (debug log, command-line and data helpers,
' metrics, application log, profiles and the progress window): only the members the programs call.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports GaldeLio.Common5

Namespace GaldeLio

    ''' <summary>
    ''' The debug log: a file per program in the temp folder. /debug on the command line turns on
    ''' Normal logging; errors are always logged.
    ''' </summary>
    Public Module ___BRDebug

        Public Property DebugMode As DebugMode = DebugMode.Off

        Private ReadOnly _LogFile As String = Path.Combine(Path.GetTempPath, Process.GetCurrentProcess.ProcessName & ".log")

        Public Sub InitDebug(commandLineArgs As List(Of String))
            If commandLineArgs.Any(Function(a) a.Equals("/debug", StringComparison.InvariantCultureIgnoreCase)) Then DebugMode = DebugMode.Normal
        End Sub

        Private Sub Write(text As String)
            Try
                File.AppendAllText(_LogFile, $"{Date.Now:yyyy-MM-dd HH:mm:ss.fff} {text}{Environment.NewLine}")
            Catch ex As IOException
            End Try
        End Sub

        Public Sub Append(text As String, mode As DebugMode, indent As DebugIndent)
            If mode <> DebugMode.Off AndAlso mode <= DebugMode Then Write(text)
        End Sub

        Public Sub EnterMethod(<CallerMemberName> Optional methodName As String = "")
            EnterMethod2(DebugMode.Normal, "", methodName)
        End Sub

        Public Sub EnterMethod2(mode As DebugMode, text As String, <CallerMemberName> Optional methodName As String = "")
            Append($"> {methodName} {text}", mode, DebugIndent.None)
        End Sub

        Public Sub ExitMethod(Optional text As String = "", <CallerMemberName> Optional methodName As String = "")
            ExitMethod2(DebugMode.Normal, text, methodName)
        End Sub

        Public Sub ExitMethod2(mode As DebugMode, text As String, <CallerMemberName> Optional methodName As String = "")
            Append($"< {methodName} {text}", mode, DebugIndent.None)
        End Sub

        ''' <summary>
        ''' Logs the error; a message box shows it too unless silent.
        ''' </summary>
        Public Sub ReportError(doing As String, ex As Exception, silent As Boolean)
            Write($"Error {doing}: {ex}")
            If Not silent Then MessageBox.Show($"An error occurred {doing}:{Environment.NewLine}{ex.Message}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub

    End Module

    Public Module ___BRGeneral

        Public Function GetApplicationTitle() As String
            Dim entry = Reflection.Assembly.GetEntryAssembly
            Dim title = entry?.GetCustomAttributes(GetType(Reflection.AssemblyTitleAttribute), False).Cast(Of Reflection.AssemblyTitleAttribute).FirstOrDefault?.Title
            Return If(String.IsNullOrEmpty(title), Process.GetCurrentProcess.ProcessName, title)
        End Function

        Public Function CheckFileExists(fileName As String) As Boolean
            Return File.Exists(fileName)
        End Function

    End Module

End Namespace

Namespace GaldeLio.Common5

    Public Enum DebugMode
        Off = 0
        Normal = 2
    End Enum

    Public Enum DebugIndent
        None
    End Enum

    Public Module CommonFunctions

        ''' <summary>
        ''' The value after key and separator (for example "/Profile" and "="), up to the
        ''' terminator; a value in double quotes runs to the closing quote. "" when absent.
        ''' </summary>
        Public Function GetStringSection2(text As String, key As String, separator As String, caseSensitive As Boolean, terminator As String, removeQuotes As Boolean) As String
            Dim start As Integer = text.IndexOf(key & separator, If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
            If start < 0 Then Return ""
            Dim value As String = text.Substring(start + key.Length + separator.Length)
            If value.StartsWith("""") AndAlso value.IndexOf(""""c, 1) > 0 Then
                value = value.Substring(0, value.IndexOf(""""c, 1) + 1)
            ElseIf value.IndexOf(terminator) >= 0 Then
                value = value.Substring(0, value.IndexOf(terminator))
            End If
            Return If(removeQuotes, value.Trim(""""c), value)
        End Function

        ''' <summary>
        ''' An invariant date such as 2024-03-05T14:00; a trailing Z or offset gives a UTC date,
        ''' none an unspecified one.
        ''' </summary>
        Public Function ParseDate(text As String) As Date
            Return Date.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End Function

        ''' <summary>
        ''' 0 for Sunday 00:00 to 167 for Saturday 23:00.
        ''' </summary>
        Public Function GetHourInWeek(value As Date) As Integer
            Return CInt(value.DayOfWeek) * 24 + value.Hour
        End Function

        Public Function ToInvariantString(value As Integer) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The column's value as T, or the default when the column is missing or NULL.
        ''' </summary>
        Public Function SafeItem(Of T)(record As IDataRecord, columnName As String, defaultValue As T) As T
            Dim ordinal As Integer
            Try
                ordinal = record.GetOrdinal(columnName)
            Catch ex As IndexOutOfRangeException
                Return defaultValue
            End Try
            If record.IsDBNull(ordinal) Then Return defaultValue
            Dim target As Type = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
            If target.IsEnum Then Return [Enum].ToObject(target, Convert.ChangeType(record.GetValue(ordinal), [Enum].GetUnderlyingType(target), CultureInfo.InvariantCulture))
            Return Convert.ChangeType(record.GetValue(ordinal), target, CultureInfo.InvariantCulture)
        End Function

        Public Function SafeItem(record As IDataRecord, columnName As String, defaultValue As String) As String
            Return SafeItem(Of String)(record, columnName, defaultValue)
        End Function

        ''' <summary>
        ''' Runs the command, trying again after a pause when SQL Server fails, at most the given
        ''' number of times.
        ''' </summary>
        Public Function ExecuteReaderRetry(command As SqlCommand, attempts As Integer, pauseMilliseconds As Integer) As SqlDataReader
            For attempt As Integer = 1 To attempts
                Try
                    Return command.ExecuteReader()
                Catch ex As SqlException When attempt < attempts
                    System.Threading.Thread.Sleep(pauseMilliseconds)
                End Try
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The folder of the profile's local files.
        ''' </summary>
        Public Function GetLocalFilesDirectory(profileName As String) As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio", profileName)
        End Function

        ''' <summary>
        ''' True when another process of this program is running.
        ''' </summary>
        Public Function IsApplicationAlreadyRunning(silent As Boolean) As Boolean
            Dim running As Boolean = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1
            If running AndAlso Not silent Then MessageBox.Show("The program is already running.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return running
        End Function

        ''' <summary>
        ''' Looks for the Visual C++ 2015 runtime; a message names the component when it is missing.
        ''' </summary>
        Public Function CheckAndPromptForVS2015Runtimes(componentName As String) As Boolean
            If File.Exists(Path.Combine(Environment.SystemDirectory, "vcruntime140.dll")) Then Return True
            MessageBox.Show($"The Visual C++ 2015 runtime, which {componentName} needs, is not installed.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End Function

    End Module

    Public NotInheritable Class CommonShared
        Public Shared Sub SetDebugMode(libraryName As String, mode As DebugMode)
            ___BRDebug.DebugMode = mode
        End Sub
    End Class

    Public NotInheritable Class EnumFunctions
        ''' <summary>
        ''' The member's Description attribute, or its name.
        ''' </summary>
        Public Shared Function GetEnumDescription(value As Object) As String
            Dim attribute = value.GetType.GetField(value.ToString)?.GetCustomAttributes(GetType(DescriptionAttribute), False).Cast(Of DescriptionAttribute).FirstOrDefault
            Return If(attribute?.Description, value.ToString)
        End Function

        Public Shared Function EnumDescription(value As Object) As String
            Return GetEnumDescription(value)
        End Function
    End Class

    Public NotInheritable Class SharedMethods
        ''' <summary>
        ''' False when the folder can't be created; a message says so unless silent.
        ''' </summary>
        Public Shared Function CreateDirectory(folder As String, silent As Boolean) As Boolean
            Try
                Directory.CreateDirectory(folder)
                Return True
            Catch ex As Exception
                If Not silent Then MessageBox.Show($"The folder '{folder}' could not be created: {ex.Message}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End Try
        End Function
    End Class

    Public Class SqlConnectionSettings
        Public Property ConnectionString As String

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub
    End Class

    ''' <summary>
    ''' Metrics go to the debug log; there is no metrics service.
    ''' </summary>
    Public Class Metrics

        Private ReadOnly _Application As Application
        Private _ApplicationName As String

        Public Sub New(application As Application, enabled As Boolean)
            _Application = application
        End Sub

        Public Sub InitializeApplication(instrumentationKey As String, applicationId As String, applicationName As String)
            _ApplicationName = applicationName
            Append($"Metrics: {applicationName} started", DebugMode.Normal, DebugIndent.None)
        End Sub

        Public Shared Sub SetUserId(userId As String)
            Append($"Metrics: user {userId}", DebugMode.Normal, DebugIndent.None)
        End Sub

        Public Shared Function GetPropertiesFromPairsArray(pairs As Object()) As Dictionary(Of String, String)
            Dim properties As New Dictionary(Of String, String)
            For index As Integer = 0 To pairs.Length - 2 Step 2
                properties(pairs(index).ToString) = pairs(index + 1)?.ToString
            Next
            Return properties
        End Function

        Public Sub TrackEvent(eventName As String, properties As Dictionary(Of String, String), values As Dictionary(Of String, Double))
            Append($"Metrics: {_ApplicationName} event {eventName} {String.Join(", ", If(values, New Dictionary(Of String, Double)).Select(Function(v) $"{v.Key}={v.Value}"))}", DebugMode.Normal, DebugIndent.None)
        End Sub

        Public Sub TrackMetric(metricName As String, value As Double, properties As Dictionary(Of String, String))
            Append($"Metrics: {_ApplicationName} {metricName}={value}", DebugMode.Normal, DebugIndent.None)
        End Sub

        Public Sub Flush(wait As Boolean)
        End Sub

        Public Sub ApplicationStartupFinished()
            Append($"Metrics: {_ApplicationName} startup finished", DebugMode.Normal, DebugIndent.None)
        End Sub

        Public Class WindowWatcher
            Private ReadOnly _Window As Window

            Public Sub New(window As Window)
                _Window = window
            End Sub

            Public Sub UserClickedOk()
                Append($"Metrics: {_Window.GetType.Name} OK", DebugMode.Normal, DebugIndent.None)
            End Sub

            Public Sub UserClickedCancel()
                Append($"Metrics: {_Window.GetType.Name} Cancel", DebugMode.Normal, DebugIndent.None)
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' The application log: with FileFlags.Daily, a file a day in the folder given.
    ''' </summary>
    Public Class AppLog

        Public Enum FileFlags
            Daily
        End Enum

        Private _Folder As String

        Public Sub SetupLogging(folder As String, flags As FileFlags)
            Directory.CreateDirectory(folder)
            _Folder = folder
        End Sub

        Public Sub Add(sourceType As AppLogItemStruct.SourceTypeEnum, source As String, text As String)
            If _Folder Is Nothing Then Exit Sub
            File.AppendAllText(Path.Combine(_Folder, Date.Now.ToString("yyyy-MM-dd") & ".log"), $"{Date.Now:HH:mm:ss}{vbTab}{sourceType}{vbTab}{source}{vbTab}{text}{Environment.NewLine}")
        End Sub

    End Class

    Public Structure AppLogItemStruct
        Public Enum SourceTypeEnum
            Application
        End Enum
    End Structure

    Public NotInheritable Class Profiles
        ''' <summary>
        ''' The MultiProfilesEnabled setting of the program's configuration file.
        ''' </summary>
        Public Shared ReadOnly Property IsMultiProfilesEnabled As Boolean
            Get
                Return String.Equals(ConfigurationManager.AppSettings("MultiProfilesEnabled"), "true", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
    End Class

    Public NotInheritable Class ProfileDescription
        <Flags>
        Public Enum LocationTypeFlags
            Local = 1
            Remote = 2
        End Enum
    End Class

    Public Class SelectProfileParams
        Public Property SelectedProfileName As String
        Public Property Background As Brush
    End Class

    ''' <summary>
    ''' A plain window listing the profiles that exist (the folders of the local files that hold a
    ''' SharedSettings.json).
    ''' </summary>
    Public NotInheritable Class SelectProfileWindow

        ''' <summary>
        ''' The chosen profile, also set in SelectedProfileName; "" on cancel.
        ''' </summary>
        Public Shared Function Show(locations As ProfileDescription.LocationTypeFlags, title As String, parameters As SelectProfileParams) As String
            Dim root As String = Path.GetDirectoryName(GetLocalFilesDirectory("x"))
            Dim names As String() = If(Directory.Exists(root) AndAlso locations.HasFlag(ProfileDescription.LocationTypeFlags.Local), Directory.GetDirectories(root).Where(Function(d) File.Exists(Path.Combine(d, "SharedSettings.json"))).Select(Function(d) Path.GetFileName(d)).ToArray, {})
            Dim list As New ListBox With {.ItemsSource = names, .SelectedItem = names.FirstOrDefault(Function(n) n = parameters.SelectedProfileName), .Height = 200, .Margin = New Thickness(8)}
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .Width = 75, .Margin = New Thickness(4)}
            Dim cancel As New Button With {.Content = "Cancel", .IsCancel = True, .Width = 75, .Margin = New Thickness(4)}
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(ok)
            buttons.Children.Add(cancel)
            Dim panel As New DockPanel
            DockPanel.SetDock(buttons, Dock.Bottom)
            panel.Children.Add(buttons)
            panel.Children.Add(list)
            Dim window As New Window With {.Title = title, .Content = panel, .Width = 320, .SizeToContent = SizeToContent.Height, .WindowStartupLocation = WindowStartupLocation.CenterScreen}
            If parameters.Background IsNot Nothing Then window.Background = parameters.Background
            AddHandler ok.Click, Sub() window.DialogResult = list.SelectedItem IsNot Nothing
            ' While the dialog is the only window, its closing must not end the program.
            Dim mode As ShutdownMode = Application.Current.ShutdownMode
            Application.Current.ShutdownMode = ShutdownMode.OnExplicitShutdown
            Dim chosen As Boolean? = window.ShowDialog()
            Application.Current.ShutdownMode = mode
            If chosen <> True Then Return ""
            parameters.SelectedProfileName = CStr(list.SelectedItem)
            Return parameters.SelectedProfileName
        End Function

    End Class

    Public Class ProgressItem
        Implements INotifyPropertyChanged

        Public Enum SuccessEnum
            None = 0
            Success = 1
            Failed = 2
        End Enum

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _Caption As String
        Private _Progress As Double
        Private _Success As SuccessEnum

        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(value As String)
                _Caption = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Caption)))
            End Set
        End Property

        Public Property Progress As Double
            Get
                Return _Progress
            End Get
            Set(value As Double)
                _Progress = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Progress)))
            End Set
        End Property

        Public Property Success As SuccessEnum
            Get
                Return _Success
            End Get
            Set(value As SuccessEnum)
                _Success = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Success)))
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The actions of a progress display; the Current... properties are those of the last action.
    ''' </summary>
    Public Class ProgressInfo
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _MultiLineCaption As String

        Public Property MultiLine As Boolean
        Public Property ShowSuccess As Boolean
        Public ReadOnly Property Actions As New ObjectModel.ObservableCollection(Of ProgressItem)

        Public Property MultiLineCaption As String
            Get
                Return _MultiLineCaption
            End Get
            Set(value As String)
                _MultiLineCaption = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MultiLineCaption)))
            End Set
        End Property

        Public Sub AddAction(caption As String)
            Actions.Add(New ProgressItem With {.Caption = caption})
        End Sub

        Private ReadOnly Property CurrentAction As ProgressItem
            Get
                If Actions.Count = 0 Then AddAction("")
                Return Actions.Last
            End Get
        End Property

        Public Property CurrentActionCaption As String
            Get
                Return CurrentAction.Caption
            End Get
            Set(value As String)
                CurrentAction.Caption = value
            End Set
        End Property

        Public Property CurrentActionProgress As Double
            Get
                Return CurrentAction.Progress
            End Get
            Set(value As Double)
                CurrentAction.Progress = value
            End Set
        End Property

        Public Property CurrentActionSuccess As ProgressItem.SuccessEnum
            Get
                Return CurrentAction.Success
            End Get
            Set(value As ProgressItem.SuccessEnum)
                CurrentAction.Success = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' A plain window showing the caption and the actions of its Progress.
    ''' </summary>
    Public Class ProgressBarWindow
        Inherits Window

        Public ReadOnly Property Progress As New ProgressInfo

        Public Sub New()
            Dim caption As New TextBlock With {.Margin = New Thickness(8), .FontWeight = FontWeights.Bold}
            caption.SetBinding(TextBlock.TextProperty, New Data.Binding(NameOf(ProgressInfo.MultiLineCaption)) With {.Source = Progress})
            Dim row As New FrameworkElementFactory(GetType(DockPanel))
            For Each part In {NameOf(ProgressItem.Success), NameOf(ProgressItem.Progress), NameOf(ProgressItem.Caption)}
                Dim text As New FrameworkElementFactory(GetType(TextBlock))
                text.SetBinding(TextBlock.TextProperty, New Data.Binding(part))
                text.SetValue(FrameworkElement.MarginProperty, New Thickness(0, 0, 8, 0))
                If part <> NameOf(ProgressItem.Caption) Then text.SetValue(DockPanel.DockProperty, Dock.Right)
                row.AppendChild(text)
            Next
            Dim actions As New ItemsControl With {.ItemsSource = Progress.Actions, .Margin = New Thickness(8), .ItemTemplate = New DataTemplate With {.VisualTree = row}}
            Dim panel As New StackPanel
            panel.Children.Add(caption)
            panel.Children.Add(actions)
            Content = panel
            Title = GetApplicationTitle()
            Width = 420
            SizeToContent = SizeToContent.Height
        End Sub

        Public Sub SetCenteredOverElement(element As FrameworkElement)
            Dim owner As Window = If(element Is Nothing, Nothing, Window.GetWindow(element))
            If owner Is Nothing OrElse owner Is Me Then
                WindowStartupLocation = WindowStartupLocation.CenterScreen
            Else
                Me.Owner = owner
                WindowStartupLocation = WindowStartupLocation.CenterOwner
            End If
        End Sub

    End Class

End Namespace
