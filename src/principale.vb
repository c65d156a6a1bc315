Imports MySql.Data.MySqlClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class principale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the first setup.txt value. The next three fields take the second, third and fourth
    ''' values, in the order xDataBaseEp, XDataBaseEpC, XPath, which differs from the order they are
    ''' declared in.
    ''' </summary>
    Public xDataBase As String
    Public xDataBaseEp As String
    Public XPath As String
    Public XDataBaseEpC As String

    Public GloAbilLive As Integer
    Public GloSocietaLive As String
    Public GloSourceLive As String
    ''' <summary>
    ''' GloUser and GloPsw are inserted unchanged into the remote log connection string built in
    ''' scrivilogerrori.
    ''' </summary>
    Public GloUser As String
    Public GloPsw As String
    Public GloServer As String
    Public GloLicenza As String

    ''' <summary>
    ''' Upper bound 52 gives 53 slots, indexes 0 to 52.
    ''' </summary>
    Private rigasetup(52) As String

    ''' <summary>
    ''' Both are set once in principale_Load from Today, so they carry a midnight time. If the form
    ''' loads at 14:00 on any day, datameno2 is midnight two days earlier and data2 is midnight two
    ''' days later, a span of four whole days.
    ''' </summary>
    Public data2 As DateTime
    Public datameno2 As DateTime

    ' EP0001: 0 reads the Jet files, anything else the local MySQL; GloEP001C = 1 takes the
    ' results from XDataBaseEpC.
    Public GloEPMode As Integer
    Public GloEP001C As Integer
    ' True loads the programme on the next tick: at start and on every Stop.
    Public oktemporizzatore As Boolean = True

    ''' <summary>
    ''' Reads setup.txt beside the program, one value a line: the competition manager's database,
    ''' the EP0001 file, the EP0001 results file, the Elfipa database, the licence code, the live
    ''' source (E, F or A), GloEPMode, GloEP001C, the live server's user and password, and the FTP
    ''' server's user and password (read by odt_pdf).
    ''' </summary>
    Private Sub principale_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' ReadAllLines throws if setup.txt is missing, and nothing here catches it. The loop
        ' copies at most 53 lines, so extra lines are ignored. Slots for lines the file lacks stay
        ' Nothing.
        Dim righe() As String = IO.File.ReadAllLines(Application.StartupPath & "\setup.txt")
        For indice As Integer = 0 To Math.Min(righe.Length, rigasetup.Length) - 1
            rigasetup(indice) = righe(indice).Trim
        Next
        xDataBase = rigasetup(0)
        xDataBaseEp = rigasetup(1)
        XDataBaseEpC = rigasetup(2)
        XPath = rigasetup(3)
        codicelicenza = rigasetup(4)
        GloSourceLive = rigasetup(5)
        ' Val reads a leading number and stops at the first character that is not part of one. So
        ' "1 local" gives 1, and text with no number gives 0, which selects the Jet files.
        GloEPMode = Val(rigasetup(6))
        GloEP001C = Val(rigasetup(7))
        GloUser = rigasetup(8)
        GloPsw = rigasetup(9)
        ' Today has no time of day, so both bounds fall on midnight whatever the load time.
        datameno2 = Today.AddDays(-2)
        data2 = Today.AddDays(2)
        CreateContextMenu()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment for the UI thread.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        ' Application.Run shows the form and keeps the message loop running until the form closes.
        ' Timer ticks and button clicks are handled on this one thread.
        Application.Run(New principale())
    End Sub

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally lets the base form dispose even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                ' The container owns the five timers and the tray icon created with Me.components
                ' in InitializeComponent, so disposing it stops the timers and disposes the icon.
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(principale))
        Me.temporizzatore = New System.Windows.Forms.Timer(Me.components)
        Me.Button2 = New System.Windows.Forms.Button()
        Me.elaborazione = New System.Windows.Forms.Label()
        Me.elaborazioni = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.timerprogrammaiscrizioni = New System.Windows.Forms.Timer(Me.components)
        Me.Button1 = New System.Windows.Forms.Button()
        Me.versione = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.wd = New System.Windows.Forms.Timer(Me.components)
        Me.Button5 = New System.Windows.Forms.Button()
        Me.timerfast = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.impostazionivideo = New System.Windows.Forms.Label()
        Me.timerclassifiche = New System.Windows.Forms.Timer(Me.components)
        Me.Button6 = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'temporizzatore
        '
        Me.temporizzatore.Enabled = True
        Me.temporizzatore.Interval = 10000
        '
        'Button2
        '
        Me.Button2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button2.Location = New System.Drawing.Point(18, 12)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(72, 43)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "Stop!"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'elaborazione
        '
        Me.elaborazione.AutoSize = True
        Me.elaborazione.Font = New System.Drawing.Font("Georgia", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.elaborazione.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.elaborazione.Location = New System.Drawing.Point(12, 366)
        Me.elaborazione.Name = "elaborazione"
        Me.elaborazione.Size = New System.Drawing.Size(193, 31)
        Me.elaborazione.TabIndex = 3
        Me.elaborazione.Text = "elaborazione"
        '
        'elaborazioni
        '
        Me.elaborazioni.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.elaborazioni.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4})
        Me.elaborazioni.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.elaborazioni.FullRowSelect = True
        Me.elaborazioni.GridLines = True
        Me.elaborazioni.HideSelection = False
        Me.elaborazioni.HotTracking = True
        Me.elaborazioni.HoverSelection = True
        Me.elaborazioni.Location = New System.Drawing.Point(18, 92)
        Me.elaborazioni.MultiSelect = False
        Me.elaborazioni.Name = "elaborazioni"
        Me.elaborazioni.Size = New System.Drawing.Size(1158, 271)
        Me.elaborazioni.TabIndex = 4
        Me.elaborazioni.UseCompatibleStateImageBehavior = False
        Me.elaborazioni.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Operazione"
        Me.ColumnHeader1.Width = 114
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Inizio"
        Me.ColumnHeader2.Width = 196
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Descrizione"
        Me.ColumnHeader3.Width = 325
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Esito"
        Me.ColumnHeader4.Width = 615
        '
        'timerprogrammaiscrizioni
        '
        Me.timerprogrammaiscrizioni.Enabled = True
        Me.timerprogrammaiscrizioni.Interval = 30000
        '
        'Button1
        '
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(96, 12)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(72, 43)
        Me.Button1.TabIndex = 5
        Me.Button1.Text = "Exit"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'versione
        '
        Me.versione.AutoSize = True
        Me.versione.Font = New System.Drawing.Font("Georgia", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.versione.ForeColor = System.Drawing.Color.DarkRed
        Me.versione.Location = New System.Drawing.Point(12, 447)
        Me.versione.Name = "versione"
        Me.versione.Size = New System.Drawing.Size(527, 31)
        Me.versione.TabIndex = 6
        Me.versione.Text = "GGLive20 - Versione del 05/02/2020"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = CType(resources.GetObject("PictureBox1.BackgroundImage"), System.Drawing.Image)
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox1.Location = New System.Drawing.Point(885, 374)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(291, 109)
        Me.PictureBox1.TabIndex = 7
        Me.PictureBox1.TabStop = False
        '
        'Button3
        '
        Me.Button3.BackColor = System.Drawing.SystemColors.Window
        Me.Button3.BackgroundImage = CType(resources.GetObject("Button3.BackgroundImage"), System.Drawing.Image)
        Me.Button3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button3.Location = New System.Drawing.Point(1182, 189)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(100, 91)
        Me.Button3.TabIndex = 8
        Me.Button3.UseVisualStyleBackColor = False
        '
        'Button4
        '
        Me.Button4.BackColor = System.Drawing.SystemColors.Window
        Me.Button4.BackgroundImage = CType(resources.GetObject("Button4.BackgroundImage"), System.Drawing.Image)
        Me.Button4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button4.Enabled = False
        Me.Button4.Location = New System.Drawing.Point(1181, 92)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(100, 91)
        Me.Button4.TabIndex = 9
        Me.Button4.UseVisualStyleBackColor = False
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.NotifyIcon1.BalloonTipTitle = "GestGare Live Results 2020"
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "GestGare Live Results 2020" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.NotifyIcon1.Visible = True
        '
        'wd
        '
        Me.wd.Enabled = True
        Me.wd.Interval = 2500
        '
        'Button5
        '
        Me.Button5.BackgroundImage = CType(resources.GetObject("Button5.BackgroundImage"), System.Drawing.Image)
        Me.Button5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button5.Enabled = False
        Me.Button5.Location = New System.Drawing.Point(1183, 286)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(99, 91)
        Me.Button5.TabIndex = 10
        Me.Button5.UseVisualStyleBackColor = True
        '
        'timerfast
        '
        Me.timerfast.Enabled = True
        Me.timerfast.Interval = 1000
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Georgia", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.DarkRed
        Me.Label1.Location = New System.Drawing.Point(549, 46)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(161, 31)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Log Errori"
        '
        'impostazionivideo
        '
        Me.impostazionivideo.AutoSize = True
        Me.impostazionivideo.Font = New System.Drawing.Font("Georgia", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.impostazionivideo.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.impostazionivideo.Location = New System.Drawing.Point(12, 397)
        Me.impostazionivideo.Name = "impostazionivideo"
        Me.impostazionivideo.Size = New System.Drawing.Size(0, 31)
        Me.impostazionivideo.TabIndex = 12
        '
        'timerclassifiche
        '
        Me.timerclassifiche.Enabled = True
        Me.timerclassifiche.Interval = 300000
        '
        'Button6
        '
        Me.Button6.BackgroundImage = CType(resources.GetObject("Button6.BackgroundImage"), System.Drawing.Image)
        Me.Button6.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button6.Location = New System.Drawing.Point(1183, 383)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(99, 91)
        Me.Button6.TabIndex = 13
        Me.Button6.UseVisualStyleBackColor = True
        '
        'principale
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(1293, 495)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.impostazionivideo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.versione)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.elaborazioni)
        Me.Controls.Add(Me.elaborazione)
        Me.Controls.Add(Me.Button2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "principale"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GGLive 20"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    ''' <summary>
    ''' All five timers are Windows Forms timers, enabled at design time, so their Tick handlers run
    ''' on the UI thread. The intervals are: temporizzatore 10 s, timerprogrammaiscrizioni 30 s, wd
    ''' 2.5 s, timerfast 1 s and timerclassifiche 5 minutes.
    ''' </summary>
    Friend WithEvents temporizzatore As Timer
    Friend WithEvents Button2 As Button
    Friend WithEvents elaborazione As Label
    ''' <summary>
    ''' The four columns are Operazione, Inizio, Descrizione and Esito. A row needs its text plus
    ''' three subitems in that order, as the Catch in scrivilogerrori builds it.
    ''' </summary>
    Friend WithEvents elaborazioni As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents ColumnHeader2 As ColumnHeader
    Friend WithEvents ColumnHeader3 As ColumnHeader
    Friend WithEvents ColumnHeader4 As ColumnHeader
    Friend WithEvents timerprogrammaiscrizioni As Timer
    Friend WithEvents Button1 As Button
    Friend WithEvents versione As Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Button3 As Button
    ''' <summary>
    ''' Button4 and Button5 start disabled.
    ''' </summary>
    Friend WithEvents Button4 As Button
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents wd As Timer
    Friend WithEvents Button5 As Button
    Friend WithEvents timerfast As Timer
    Friend WithEvents Label1 As Label
    Friend WithEvents impostazionivideo As Label
    Friend WithEvents timerclassifiche As Timer
    Friend WithEvents Button6 As Button

    ''' <summary>
    ''' Writes one row to the remote error log. Only "Elfipa" is limited to one row per licence code
    ''' per calendar day; every other operation is inserted on each call.
    ''' </summary>
    Private Sub scrivilogerrori(operazione As String, dataevento As DateTime, descrizione As String, esito As String)
        ' Connects to the impostazioni database on port 3306 with SSL required and compression on.
        ' If Open throws, control goes straight to the Catch and no row is written.
        Dim myconnectionstring As String = "server=live.results.example;database=" + "impostazioni" + ";user id=" & GloUser & ";password=" & GloPsw & ";port=3306;SslMode=Required;UseCompression=True;allowLoadLocalInfile=False;POOLING=FALSE"
        Dim myconnection As New MySqlConnection(myconnectionstring)
        Try
            myconnection.Open()
            ' ripeti starts True, so every operation except "Elfipa" skips the lookup and is
            ' inserted.
            Dim ripeti As Boolean = True
            Dim sqlcommand As String
            If operazione = "Elfipa" Then
                sqlcommand = "select * from logerrorigglive where CodiceSocieta = @codicesocieta and Operazione = 'elfipa' and DataEvento >= @dal and DataEvento <= @al"
                Dim mysqldatadapter = New MySqlDataAdapter()
                mysqldatadapter.SelectCommand = New MySqlCommand(sqlcommand, myconnection)
                mysqldatadapter.SelectCommand.Parameters.AddWithValue("@codicesocieta", codicelicenza.Trim())
                ' The window spans the whole day of dataevento, e.g. 2020-02-05 00:00:00 to
                ' 2020-02-05 23:59:59, whatever its time of day.
                mysqldatadapter.SelectCommand.Parameters.AddWithValue("@dal", Format(dataevento, "yyyy-MM-dd") & " 00:00:00")
                ' Because inserts store whole seconds, every row written on that day, including
                ' one at 23:59:59, falls inside the window.
                mysqldatadapter.SelectCommand.Parameters.AddWithValue("@al", Format(dataevento, "yyyy-MM-dd") & " 23:59:59")
                Dim datatable = New DataTable()
                mysqldatadapter.Fill(datatable)
                ' Any existing row that day suppresses the insert, even if the new description or
                ' outcome differs.
                If (datatable.Rows.Count > 0) Then
                    ripeti = False
                End If
            End If
            If ripeti = True Then
                sqlcommand = "insert into logerrorigglive(CodiceSocieta, Operazione, DataEvento,Descrizione,  Esito) 
                values 
                (@codicesocieta, @operazione, @dataevento, @descrizione, @esito)"
                Dim myquery As New MySqlCommand(sqlcommand, myconnection)
                ' Trim drops spaces around the licence code, so a code read with trailing blanks
                ' still matches the lookup above.
                myquery.Parameters.AddWithValue("@codicesocieta", codicelicenza.Trim())
                myquery.Parameters.AddWithValue("@operazione", operazione)
                ' Stored as 24-hour text to the second, so two events in the same second get the
                ' same timestamp.
                myquery.Parameters.AddWithValue("@dataevento", Format(dataevento, "yyyy-MM-dd HH:mm:ss"))
                myquery.Parameters.AddWithValue("@descrizione", descrizione)
                myquery.Parameters.AddWithValue("@esito", esito)
                myquery.ExecuteNonQuery()
            End If
        Catch ex As Exception
            ' A failed log write is never rethrown; it only shows as a list row. This touches a
            ' control, so the method must run on the UI thread.
            Dim listItem As New ListViewItem
            listItem.Text = "Log Errori"
            ' Now.ToString uses the current culture, so the Inizio text follows the machine's
            ' regional date format, unlike the fixed yyyy-MM-dd form stored remotely.
            listItem.SubItems.Add(Now.ToString)
            listItem.SubItems.Add("Scrittura log su db remoto")
            listItem.SubItems.Add("ERROR - " & ex.Message)
            ' If the failure comes after Open, the connection is still open here. It is closed by
            ' the State check after End Try, not in this Catch.
            elaborazioni.Items.Add(listItem)
        End Try
        ' Pooling is off, so every call opens and closes its own connection.
        If myconnection.State = ConnectionState.Open Then myconnection.Close()
    End Sub
End Class
