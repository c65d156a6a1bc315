' STAND-IN: iText 7 is not served here. These classes keep the iText 7 names and only the members
' odt_pdf calls, and lay the document out through iTextSharp.LGPLv2.Core.
Imports System.IO
Imports TS = iTextSharp.text

Namespace Global.iText.Kernel.Geom
    Public Class PageSize
        Friend ReadOnly Rettangolo As TS.Rectangle
        Public Shared ReadOnly A4 As New PageSize(TS.PageSize.A4)

        Friend Sub New(rettangolo As TS.Rectangle)
            Me.Rettangolo = rettangolo
        End Sub

        ' Landscape: width and height swapped, as iText 7 does.
        Public Function Rotate() As PageSize
            Return New PageSize(New TS.Rectangle(Rettangolo.Height, Rettangolo.Width))
        End Function
    End Class
End Namespace

Namespace Global.iText.Kernel.Font
    Public Class PdfFont
        Friend ReadOnly Base As iTextSharp.text.pdf.BaseFont

        Friend Sub New(base As iTextSharp.text.pdf.BaseFont)
            Me.Base = base
        End Sub
    End Class

    Public Class PdfFontFactory
        ' A TrueType file, embedded.
        Public Shared Function CreateFont(percorso As String) As PdfFont
            Return New PdfFont(iTextSharp.text.pdf.BaseFont.CreateFont(percorso.Replace("\", Path.DirectorySeparatorChar), iTextSharp.text.pdf.BaseFont.IDENTITY_H, iTextSharp.text.pdf.BaseFont.EMBEDDED))
        End Function
    End Class
End Namespace

Namespace Global.iText.Kernel.Pdf
    Public Class PdfWriter
        Friend ReadOnly Flusso As Stream

        Public Sub New(percorso As String)
            Flusso = New FileStream(percorso, FileMode.Create)
        End Sub
    End Class

    Public Class PdfDocument
        Friend ReadOnly Writer As PdfWriter
        Friend Pagina As Geom.PageSize = Geom.PageSize.A4

        Public Sub New(writer As PdfWriter)
            Me.Writer = writer
        End Sub

        Public Sub SetDefaultPageSize(pagina As Geom.PageSize)
            Me.Pagina = pagina
        End Sub
    End Class
End Namespace

Namespace Global.iText.IO.Image
    Public Class ImageData
        Friend ReadOnly Contenuto As Byte()

        Friend Sub New(dati As Byte())
            Contenuto = dati
        End Sub
    End Class

    Public Class ImageDataFactory
        Public Shared Function Create(percorso As String) As ImageData
            Return New ImageData(File.ReadAllBytes(percorso))
        End Function
    End Class
End Namespace

Namespace Global.iText.Layout.Properties
    Public Enum AreaBreakType
        NEXT_PAGE
    End Enum

    Public Enum HorizontalAlignment
        LEFT
        CENTER
    End Enum
End Namespace

Namespace Global.iText.Layout.Borders
    Public Class Border
        Public Shared ReadOnly NO_BORDER As Border = Nothing
    End Class
End Namespace

Namespace Global.iText.Layout.Element
    Public Class Paragraph
        Friend ReadOnly Testo As String
        Friend Carattere As Kernel.Font.PdfFont
        Friend Dimensione As Single
        Friend Interlinea As Single

        Public Sub New(testo As String)
            Me.Testo = testo
        End Sub

        Public Function SetFont(carattere As Kernel.Font.PdfFont) As Paragraph
            Me.Carattere = carattere
            Return Me
        End Function

        Public Function SetFontSize(dimensione As Single) As Paragraph
            Me.Dimensione = dimensione
            Return Me
        End Function

        Public Function SetFixedLeading(interlinea As Single) As Paragraph
            Me.Interlinea = interlinea
            Return Me
        End Function
    End Class

    Public Class Image
        Friend ReadOnly Dati As IO.Image.ImageData
        Friend Larghezza As Single

        Public Sub New(dati As IO.Image.ImageData)
            Me.Dati = dati
        End Sub

        Public Function SetWidth(larghezza As Single) As Image
            Me.Larghezza = larghezza
            Return Me
        End Function
    End Class

    Public Class AreaBreak
        ''' <summary>
        ''' The break type is dropped in this stub, unlike iText 7, which keeps it; Document.Add
        ''' turns any AreaBreak into a new page whatever type was given.
        ''' </summary>
        Public Sub New(tipo As Properties.AreaBreakType)
        End Sub
    End Class

    Public Class Cell
        Friend ReadOnly Righe As Integer
        Friend ReadOnly Colonne As Integer
        Friend ReadOnly Contenuto As New List(Of Object)
        Friend Bordi As Integer = TS.Rectangle.BOX

        Public Sub New(righe As Integer, colonne As Integer)
            Me.Righe = righe
            Me.Colonne = colonne
        End Sub

        Public Function Add(elemento As Object) As Cell
            Contenuto.Add(elemento)
            Return Me
        End Function

        ' Only NO_BORDER is passed: each call takes a side away.
        Public Function SetBorder(bordo As Borders.Border) As Cell
            ' The argument is ignored in this stub: every side is removed whatever Border is
            ' passed. In iText 7, SetBorder puts the given border on all four sides.
            Bordi = TS.Rectangle.NO_BORDER
            Return Me
        End Function

        Public Function SetBorderLeft(bordo As Borders.Border) As Cell
            ' As in SetBorder, the argument is ignored here and the left side is always cleared.
            ' iText 7 sets that side to the Border passed. SetBorderRight below does the same for
            ' the right side.
            Bordi = Bordi And Not TS.Rectangle.LEFT_BORDER
            Return Me
        End Function

        Public Function SetBorderRight(bordo As Borders.Border) As Cell
            Bordi = Bordi And Not TS.Rectangle.RIGHT_BORDER
            Return Me
        End Function
    End Class

    Public Class Table
        Friend ReadOnly NumeroColonne As Integer
        Friend ReadOnly Celle As New List(Of Cell)
        Friend Carattere As Kernel.Font.PdfFont
        Friend Dimensione As Single = 12
        Friend Allineamento As Properties.HorizontalAlignment = Properties.HorizontalAlignment.CENTER

        Public Sub New(colonne As Integer)
            NumeroColonne = colonne
        End Sub

        Public Function AddCell(cella As Cell) As Table
            Celle.Add(cella)
            Return Me
        End Function

        Public Function SetHorizontalAlignment(allineamento As Properties.HorizontalAlignment) As Table
            Me.Allineamento = allineamento
            Return Me
        End Function

        ' As in iText 7, the table's font and size are inherited when the table is laid out.
        Public Function SetFont(carattere As Kernel.Font.PdfFont) As Table
            Me.Carattere = carattere
            Return Me
        End Function

        Public Function SetFontSize(dimensione As Single) As Table
            Me.Dimensione = dimensione
            Return Me
        End Function

        Friend Function Componi() As iTextSharp.text.pdf.PdfPTable
            Dim tabella As New iTextSharp.text.pdf.PdfPTable(NumeroColonne) With {.WidthPercentage = 100}
            tabella.HorizontalAlignment = If(Allineamento = Properties.HorizontalAlignment.LEFT, TS.Element.ALIGN_LEFT, TS.Element.ALIGN_CENTER)
            For Each cella In Celle
                Dim pdfcella As New iTextSharp.text.pdf.PdfPCell With {.Colspan = cella.Colonne, .Rowspan = cella.Righe, .Border = cella.Bordi}
                For Each elemento In cella.Contenuto
                    If TypeOf elemento Is Image Then
                        Dim immagine = TS.Image.GetInstance(CType(elemento, Image).Dati.Contenuto)
                        If CType(elemento, Image).Larghezza > 0 Then immagine.ScaleAbsolute(CType(elemento, Image).Larghezza, immagine.Height * CType(elemento, Image).Larghezza / immagine.Width)
                        pdfcella.AddElement(immagine)
                    Else
                        Dim paragrafo = CType(elemento, Paragraph)
                        Dim carattereCella = If(paragrafo.Carattere, Carattere)
                        Dim dimensioneCella = If(paragrafo.Dimensione > 0, paragrafo.Dimensione, Dimensione)
                        Dim font = If(carattereCella IsNot Nothing, New TS.Font(carattereCella.Base, dimensioneCella), New TS.Font(TS.Font.HELVETICA, dimensioneCella))
                        Dim testo As New TS.Paragraph(paragrafo.Testo, font)
                        If paragrafo.Interlinea > 0 Then testo.SetLeading(paragrafo.Interlinea, 0)
                        pdfcella.AddElement(testo)
                    End If
                Next
                tabella.AddCell(pdfcella)
            Next
            tabella.CompleteRow()
            Return tabella
        End Function
    End Class
End Namespace

Namespace Global.iText.Layout
    Public Class Document
        Private ReadOnly Pdf As Kernel.Pdf.PdfDocument
        Private Margini() As Single = {36, 36, 36, 36}
        Private Documento As TS.Document

        Public Sub New(pdf As Kernel.Pdf.PdfDocument)
            Me.Pdf = pdf
        End Sub

        Public Sub SetMargins(sopra As Single, destra As Single, sotto As Single, sinistra As Single)
            Margini = {sopra, destra, sotto, sinistra}
        End Sub

        ' The page size may still change after the document is made, so it opens on the first Add.
        Private Function Aperto() As TS.Document
            If Documento Is Nothing Then
                Documento = New TS.Document(Pdf.Pagina.Rettangolo, Margini(3), Margini(1), Margini(0), Margini(2))
                iTextSharp.text.pdf.PdfWriter.GetInstance(Documento, Pdf.Writer.Flusso)
                Documento.Open()
            End If
            Return Documento
        End Function

        Public Function Add(elemento As Object) As Document
            If TypeOf elemento Is Element.AreaBreak Then
                Aperto().NewPage()
            Else
                ' Anything other than an AreaBreak is cast to Table, so adding a Paragraph or an
                ' Image straight to the document throws an InvalidCastException in this stub.
                ' iText 7 accepts any block element there.
                Aperto().Add(CType(elemento, Element.Table).Componi())
            End If
            Return Me
        End Function

        Public Sub Close()
            Try
                Aperto().Close()
            Finally
                Pdf.Writer.Flusso.Close()
            End Try
        End Sub
    End Class
End Namespace
