' Holds the state of one media item for data binding: its file and thumbnail paths, thumbnail
' image, proxy file status and progress, video dimensions, audio duration and waveform samples.
' Every setter writes its backing field and then calls NotifyPropertyChanged, which raises
' PropertyChanged on the WPF application's dispatcher thread. Background code can therefore set
' these properties and still have bound controls refresh. The event fires on every assignment,
' even when the new value equals the old one.
Imports System.ComponentModel

Namespace IxtaFen
Public Class MediaAsset
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Dispatcher.Invoke is synchronous, so a setter called from a worker thread waits until the UI
    ''' thread has run all PropertyChanged handlers; called from the UI thread, the handlers run
    ''' directly.
    ''' </summary>
    Private Sub NotifyPropertyChanged(propertyName As String)
        ' Only notify when an application is running
        If System.Windows.Application.Current IsNot Nothing Then
            System.Windows.Application.Current.Dispatcher.Invoke(Sub() RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName)))
        End If
    End Sub

    ' Use private backing fields to prevent infinite recursion
    Private _FilePath As String
    Public Property FilePath As String
        Get
            Return _FilePath
        End Get
        Set(value As String)
            _FilePath = value
            ' The string passed must match the property name exactly, or bound controls will not
            ' refresh.
            NotifyPropertyChanged("FilePath")
        End Set
    End Property

    Private _ThumbnailPath As String
    Public Property ThumbnailPath As String
        Get
            Return _ThumbnailPath
        End Get
        Set(value As String)
            _ThumbnailPath = value
            NotifyPropertyChanged("ThumbnailPath")
        End Set
    End Property

    Private _ThumbnailImage As System.Windows.Media.Imaging.BitmapSource
    Public Property ThumbnailImage As System.Windows.Media.Imaging.BitmapSource
        Get
            Return _ThumbnailImage
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapSource)
            _ThumbnailImage = value
            NotifyPropertyChanged("ThumbnailImage")
        End Set
    End Property

    ' Proxy properties
    Private _ProxyFilePath As String = ""
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so readers can compare or test its length
    ''' without a null check.
    ''' </summary>
    Public Property ProxyFilePath As String
        Get
            Return _ProxyFilePath
        End Get
        Set(value As String)
            _ProxyFilePath = value
            NotifyPropertyChanged("ProxyFilePath")
        End Set
    End Property

    Private _IsProxyReady As Boolean = False
    Public Property IsProxyReady As Boolean
        Get
            Return _IsProxyReady
        End Get
        Set(value As Boolean)
            _IsProxyReady = value
            NotifyPropertyChanged("IsProxyReady")
        End Set
    End Property

    Private _IsProxyProcessing As Boolean = False
    Public Property IsProxyProcessing As Boolean
        Get
            Return _IsProxyProcessing
        End Get
        Set(value As Boolean)
            _IsProxyProcessing = value
            NotifyPropertyChanged("IsProxyProcessing")
        End Set
    End Property

    Private _ProxyProgress As Double = 0
    ''' <summary>
    ''' Stored exactly as given; the setter does not clamp the value to any range.
    ''' </summary>
    Public Property ProxyProgress As Double
        Get
            Return _ProxyProgress
        End Get
        Set(value As Double)
            _ProxyProgress = value
            NotifyPropertyChanged("ProxyProgress")
        End Set
    End Property

    ' Original dimensions for video assets
    Private _OriginalWidth As Double = 0
    ''' <summary>
    ''' Both dimensions stay 0 until something assigns them.
    ''' </summary>
    Public Property OriginalWidth As Double
        Get
            Return _OriginalWidth
        End Get
        Set(value As Double)
            _OriginalWidth = value
            NotifyPropertyChanged("OriginalWidth")
        End Set
    End Property

    Private _OriginalHeight As Double = 0
    Public Property OriginalHeight As Double
        Get
            Return _OriginalHeight
        End Get
        Set(value As Double)
            _OriginalHeight = value
            NotifyPropertyChanged("OriginalHeight")
        End Set
    End Property

    ' Duration for audio clips
    Private _AudioDuration As Double = 0
    Public Property AudioDuration As Double
        Get
            Return _AudioDuration
        End Get
        Set(value As Double)
            _AudioDuration = value
            NotifyPropertyChanged("AudioDuration")
        End Set
    End Property

    ' Waveform data for audio visualization
    Private _WaveformData As Short()
    ''' <summary>
    ''' Only assigning a new array raises PropertyChanged; changing elements of the current array in
    ''' place notifies no one.
    ''' </summary>
    Public Property WaveformData As Short()
        Get
            Return _WaveformData
        End Get
        Set(value As Short())
            _WaveformData = value
            NotifyPropertyChanged("WaveformData")
        End Set
    End Property
End Class

End Namespace
