Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GALVENO.MailPolicy.AdministrationConsole.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property arrow_up_right() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_up_right", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property check() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("check", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property checks() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("checks", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property delete() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("delete", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property download() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("download", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property earth_link() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("earth_link", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property earth_plug() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("earth_plug", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property funnel() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("funnel", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property gearwheels() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("gearwheels", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property log_in() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("log_in", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property log_out() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("log_out", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property mail_earth2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("mail_earth2", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property nav_left() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("nav_left", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property nav_refresh1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("nav_refresh1", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property question() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("question", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property server_client_exchange() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("server_client_exchange", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property user1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("user1", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Aborted() As String
            Get
                Return ResourceManager.GetString("Aborted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Cancelled() As String
            Get
                Return ResourceManager.GetString("Cancelled", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DownloadAborted() As String
            Get
                Return ResourceManager.GetString("DownloadAborted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DownloadErrorOccured() As String
            Get
                Return ResourceManager.GetString("DownloadErrorOccured", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DownloadFileNotExist() As String
            Get
                Return ResourceManager.GetString("DownloadFileNotExist", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DownloadServerError() As String
            Get
                Return ResourceManager.GetString("DownloadServerError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DownloadSuccesfull() As String
            Get
                Return ResourceManager.GetString("DownloadSuccesfull", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Downloading() As String
            Get
                Return ResourceManager.GetString("Downloading", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Downloadspeed() As String
            Get
                Return ResourceManager.GetString("Downloadspeed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FileNotFound() As String
            Get
                Return ResourceManager.GetString("FileNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Filesize() As String
            Get
                Return ResourceManager.GetString("Filesize", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InvalidUrl() As String
            Get
                Return ResourceManager.GetString("InvalidUrl", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Load() As String
            Get
                Return ResourceManager.GetString("Load", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgError() As String
            Get
                Return ResourceManager.GetString("MsgError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MsgInformation() As String
            Get
                Return ResourceManager.GetString("MsgInformation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NotAZipFile() As String
            Get
                Return ResourceManager.GetString("NotAZipFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Saveto() As String
            Get
                Return ResourceManager.GetString("Saveto", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UpdateAfterRestart() As String
            Get
                Return ResourceManager.GetString("UpdateAfterRestart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VersionisUpToDate() As String
            Get
                Return ResourceManager.GetString("VersionisUpToDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _of() As String
            Get
                Return ResourceManager.GetString("_of", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property calculate() As String
            Get
                Return ResourceManager.GetString("calculate", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
