' Holds the application's folder paths, each made of the process base directory, a folder name and
' a trailing backslash, with properties to read or replace them.
Namespace GestioneDati.Fissi
Public Class Percorsi

    ''' <summary>
    ''' Computed per instance when it is built. The trailing backslash lets callers append a file
    ''' name directly, as the animation classes do with Movies and Video.
    ''' </summary>
    Private m_system As String = AppDomain.CurrentDomain.BaseDirectory & "System\"
    Private m_slide As String = AppDomain.CurrentDomain.BaseDirectory & "Slide\"
    Private m_esterni As String = AppDomain.CurrentDomain.BaseDirectory & "Esterni\"
    Private m_movies As String = AppDomain.CurrentDomain.BaseDirectory & "Movies\"
    ''' <summary>
    ''' Exposed as the Video property although the folder is VideoP; AnimazioneVideo builds its file
    ''' paths from it.
    ''' </summary>
    Private m_video As String = AppDomain.CurrentDomain.BaseDirectory & "VideoP\"
    Private m_foto As String = AppDomain.CurrentDomain.BaseDirectory & "Foto\"
    Private m_audio As String = AppDomain.CurrentDomain.BaseDirectory & "Audio\"
    Private m_audio2 As String = AppDomain.CurrentDomain.BaseDirectory & "Audio2\"

    '*************************************************
    'Proprieta
    '*************************************************
    Public Property System() As String
        Get
            Return m_system
        End Get
        Set(value As String)
            ' A replacement is used exactly as given; callers concatenate file names onto it, so
            ' it needs its own trailing separator.
            m_system = value
        End Set
    End Property

    Public Property Slide() As String
        Get
            Return m_slide
        End Get
        Set(value As String)
            m_slide = value
        End Set
    End Property

    Public Property Esterni() As String
        Get
            Return m_esterni
        End Get
        Set(value As String)
            m_esterni = value
        End Set
    End Property

    Public Property Movies() As String
        Get
            Return m_movies
        End Get
        Set(value As String)
            m_movies = value
        End Set
    End Property

    Public Property Video() As String
        Get
            Return m_video
        End Get
        Set(value As String)
            m_video = value
        End Set
    End Property

    Public Property Foto() As String
        Get
            Return m_foto
        End Get
        Set(value As String)
            m_foto = value
        End Set
    End Property

    Public Property Audio() As String
        Get
            Return m_audio
        End Get
        Set(value As String)
            m_audio = value
        End Set
    End Property

    Public Property Audio2() As String
        Get
            Return m_audio2
        End Get
        Set(value As String)
            m_audio2 = value
        End Set
    End Property

End Class
End Namespace
