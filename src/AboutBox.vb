' Shows an About dialog whose text and logo come from properties that the caller sets before the
' form is shown; the Load handler reads them once and copies them into the labels and picture box.
' The version line is built from the supplied version string and the executable's last-write time,
' which serves as the build time. The shared helpers find the running executable, read its
' timestamp and format a date without the weekday. Any failure while finding the executable or
' loading the logo is swallowed, and that part is simply left out.
Partial Public Class AboutBox

    'String sections for populating the Dialog
    Private _AppName As String = ""
    Private _Version As String = ""
    Private _Copyright As String = ""
    Private _PoweredBy As String = ""

    Private _LogoPath As String = ""
    Private _BackgroundColor As Color = Color.White

    Private ReadOnly Tips As New ToolTip()

    ''' <summary>
    ''' Hidden keeps the designer from writing this value into generated code, so it must be set in
    ''' code before the form loads, because Load reads the backing fields only once.
    ''' </summary>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property AppName As String
        Get
            Return _AppName
        End Get
        Set(value As String)
            _AppName = value
        End Set
    End Property
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property AppVersion As String
        Get
            Return _Version
        End Get
        Set(value As String)
            _Version = value
        End Set
    End Property
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Copyright As String
        Get
            Return _Copyright
        End Get
        Set(value As String)
            _Copyright = value
        End Set
    End Property

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property PoweredBy As String
        Get
            Return _PoweredBy
        End Get
        Set(value As String)
            _PoweredBy = value
        End Set
    End Property

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property LogoPath As String
        Get
            Return _LogoPath
        End Get
        Set(value As String)
            _LogoPath = value
        End Set
    End Property

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property BackgroundColor As Color
        Get
            Return _BackgroundColor
        End Get
        Set(value As Color)
            _BackgroundColor = value
        End Set
    End Property

    ''' <summary>
    ''' Tries three sources in order and returns the first one that is non-blank and exists on disk.
    ''' A source that throws, such as MainModule being denied, is skipped, and "" is returned when
    ''' none qualifies.
    ''' </summary>
    Public Shared Function RunningFrom() As String

        For Each Pick As Func(Of String) In {
            Function() Application.ExecutablePath,
            Function() Process.GetCurrentProcess().MainModule.FileName,
            Function() Reflection.Assembly.GetEntryAssembly()?.Location}
            Try
                Dim Candidate As String = Pick.Invoke()
                If Not String.IsNullOrWhiteSpace(Candidate) AndAlso IO.File.Exists(Candidate) Then Return Candidate
            Catch ex As Exception
            End Try
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Date.MinValue is the marker for an unknown time, and Versioned checks for it.
    ''' </summary>
    Public Shared Function Built() As Date
        Try
            Dim File As String = RunningFrom()
            If File = "" Then Return Date.MinValue
            Return IO.File.GetLastWriteTime(File)
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    Public Shared Function Dated(ByVal [When] As Date) As String
        Try
            Dim Pattern As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern
            ' "dddd" must be removed before "ddd", or removing "ddd" first would leave a stray "d"
            ' from each "dddd".
            For Each Day As String In {"dddd", "ddd"}
                Pattern = Pattern.Replace(Day, "")
            Next

            ' With a pattern of "dddd, MMMM d, yyyy", removing the weekday leaves ", MMMM d,
            ' yyyy", and trimming commas and spaces gives "MMMM d, yyyy".
            Pattern = Pattern.Trim.Trim(","c, " "c).Trim

            ' Removing a weekday from the middle of a pattern can leave double spaces or a space
            ' before a comma, so both are tidied here.
            Do While Pattern.Contains("  ")
                Pattern = Pattern.Replace("  ", " ")
            Loop
            Pattern = Pattern.Replace(" ,", ",")
            ' When stripping leaves nothing, this falls back to the culture's full long date,
            ' weekday included.
            If Pattern = "" Then Return [When].ToString("D") ' Fully Formatted Date Stamp
            Return [When].ToString(Pattern)
        Catch ex As Exception
            Return [When].ToString("D")
        End Try
    End Function

    ''' <summary>
    ''' With a version of "1.2" and a known time, the result is "Version 1.2", a line break, then
    ''' "built &lt;date&gt; (&lt;short time&gt;)". Without a version, only the "built" line is
    ''' returned, and with neither it is "Version unknown".
    ''' </summary>
    Private Function Versioned() As String

        Dim Version As String = If(_Version = "", "", "Version " + _Version)

        Dim Time As Date = Built()
        If Time = Date.MinValue Then Return If(Version = "", "Version unknown", Version)

        Dim T As String = "built " + Dated(Time) + " (" + Time.ToString("t") + ")"
        Return If(Version = "", T, Version + vbCrLf + T)
    End Function

    Private Sub AboutBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        BackColor = _BackgroundColor
        Text = "About " + _AppName
        lbl_AppName.Text = _AppName
        lbl_Version.Text = Versioned()
        Try
            Dim File As String = RunningFrom()
            If File <> "" Then
                ' The tooltip shows the full path of the executable whose timestamp produced the
                ' version text.
                Tips.SetToolTip(lbl_Version, File)
            End If
        Catch ex As Exception
        End Try
        lbl_Copyright.Text = _Copyright
        lbl_PoweredBy.Text = _PoweredBy
        ' The label is hidden when no PoweredBy text was given, so it leaves no blank line.
        lbl_PoweredBy.Visible = _PoweredBy.Length > 0
        ' Set Picture
        Try
            If Not _LogoPath.Length = 0 AndAlso IO.File.Exists(_LogoPath) Then
                ' The image is copied into a new Bitmap so that disposing the loaded image
                ' releases the file, which Image.FromFile keeps open. A missing file or a load
                ' failure leaves the designer's picture in place.
                Using Picture As Image = Image.FromFile(_LogoPath)
                    pic_Logo.Image = New Bitmap(Picture)
                End Using
            End If
        Catch ex As Exception
        End Try

    End Sub

End Class
