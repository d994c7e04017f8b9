Imports System.Configuration
Imports System.IO
Imports 中易服装鞋业进销存管理系统

''' <summary>Base data: products, colours, sizes, barcodes, labels, spelling, import, About.</summary>
Public Class BaseTests
    Inherits ProgramTest

    Public Sub New()
        ' Product 1 (code A100) sits under category 10, with colour 01 and sizes 38 and 39. Each
        ' barcode is the product, colour and size codes run together (A100+01+38 = A1000138). Only
        ' colour 1, size 38 has stock: 2 pieces.
        MyBase.New("insert into Base_Color values (1,'01','红'),(2,'02','蓝'); insert into Base_Size values (1,'38','38码','M'),(2,'39','39码','L');
            insert into Base_Materiel(FID,FCode,FName,FParentID,FFabric,FZXBZ1) values (10,'JK','夹克类',0,null,null),(1,'A100','夹克',10,'棉',true);
            insert into Product_Color values (1,1); insert into Product_Size values (1,1),(1,2);
            insert into Product_Detail values (1,1,1,'A1000138',0,0,true),(1,1,2,'A1000139',0,0,true);
            insert into Materiel_Stock(FStorageID,FMaterielID,FColorID,FSizeID,FStockNumber) values (1,1,1,1,2);")
    End Sub

    Private Shared ReadOnly Property BaseEvents As Easy.Win.EasyBase.EventHandler
        Get
            Return EasyBase.EventHandler
        End Get
    End Property

    ''' <summary>
    ''' Reads one field from every row of a named grid in the editor's window, as strings in row
    ''' order, so a whole column can be compared at once.
    ''' </summary>
    Private Shared Function Column(ByVal Editor As Easy.Win.EasyBase.DataEditor, ByVal Grid As String, ByVal Field As String) As String()
        Dim G As EasyGrid = Editor.BasicDataWindow.Grid(Grid)
        Return Enumerable.Range(0, G.Rows.Count).Select(Function(i) CStr(G(i, Field))).ToArray
    End Function

    <Fact>
    Public Sub ProductCodeRebuildsEveryBarcode()
        Dim Editor As Easy.Win.EasyBase.DataEditor = EasyBase.OpenEditor("Mat", 1)
        ' The code goes in through the prop-changed event, which is expected to rebuild every
        ' barcode: B200 with 01 and 38 or 39 gives B2000138 and B2000139.
        BaseEvents.RaiseBasicItemPropChanged(Editor, "FCode", "B200")
        Assert.Equal({"B2000138", "B2000139"}, Column(Editor, "Product_Detail", "FBarCode"))
    End Sub

    <Fact>
    Public Sub NameGetsItsSpelling()
        ' Each tuple is editor, field, typed text and expected spelling. The spelling is the
        ' initials of the Chinese characters in capitals, with Latin letters kept, so 中国A gives
        ' ZGA.
        For Each Item In {("Mat", "FName", "中国服装", "ZGFZ"), ("Client", "FShortName", "中国A", "ZGA"), ("Store", "FName", "总店", "ZD")}
            Dim Editor As Easy.Win.EasyBase.DataEditor = EasyBase.OpenEditor(Item.Item1)
            Editor.AddNew()
            BaseEvents.RaiseBasicItemPropChanged(Editor, Item.Item2, Item.Item3)
            Assert.Equal(Item.Item4, Editor.ItemValue("FName_Spell"))
        Next
    End Sub

    <Fact>
    Public Sub ImportFillsAnEmptySpellingFromTheShortOrFullName()
        Dim Clients As New DataTable
        Clients.Columns.Add("FName")
        Clients.Columns.Add("FName_Spell")
        ' The first row has no spelling and is expected to get ZGFZ, with its name landing in
        ' FShortName. The second keeps the CK1 it was given and ends with an empty short name.
        Clients.Rows.Add("中国服装", Nothing)
        Clients.Rows.Add("长裤", "CK1")
        EasyBase.ImportBasicData("Client", Clients)
        Assert.Equal({"中国服装/ZGFZ", "/CK1"}, Cnn.GetDataTable("Select FShortName,FName_Spell from Base_Client Order By FID").Rows.Cast(Of DataRow).Select(Function(R) R(0) & "/" & R(1)))
        ' Clone copies the columns but no rows. An empty string counts as no spelling, and O'Neil
        ' is kept as it stands, apostrophe included, before JK from 夹克.
        Dim Products As DataTable = Clients.Clone
        Products.Rows.Add("O'Neil夹克", "")
        EasyBase.ImportBasicData("Mat", Products)
        Assert.Equal("O'NeilJK", Cnn.GetSingleValue("Select FName_Spell from Base_Materiel Where FName like 'O%'"))
    End Sub

    <Fact>
    Public Sub NewProductListsTheColoursAndSizesAndACopyKeepsItsOwn()
        Dim Editor As Easy.Win.EasyBase.DataEditor = EasyBase.OpenEditor("Mat")
        Editor.AddNew()
        Assert.Equal({"红", "蓝", "38码", "39码"}, Column(Editor, "Base_Color", "FName").Concat(Column(Editor, "Base_Size", "FName")))
        Editor = EasyBase.OpenEditor("Mat", 1)
        ' The copy of product 1 no longer offers its colour 红 or its sizes, so only 蓝 is left on
        ' offer. It brings its two detail rows and is expected to have FID 0.
        Editor.AddNew(True)
        AssertValues({"蓝", 0, 2, 0}, {String.Join(",", Column(Editor, "Base_Color", "FName")), Column(Editor, "Base_Size", "FName").Length, Column(Editor, "Product_Detail", "FBarCode").Length, Editor.ItemValue("FID")})
    End Sub

    <Fact>
    Public Sub ColoursAndSizesComeAndGoWithTheirDetailRows()
        Dim Editor As Easy.Win.EasyBase.DataEditor = EasyBase.OpenEditor("Mat")
        Editor.AddNew()
        Editor.ItemValue("FCode") = "P01"
        Dim Click = Sub(Command As String) BaseEvents.RaiseBasicDataEditorCommandClick(Editor, Command)
        ' One size and one colour give one detail row, P01+01+38. The values typed into it must
        ' survive the colour being removed and added back.
        Click("btnAddSize")
        Click("btnAddColor")
        Dim Detail As EasyGrid = Editor.BasicDataWindow.Grid("Product_Detail")
        Detail(0, "FMaxStockNumber") = 9
        Detail(0, "FMemberDiscount") = True
        Assert.Equal({"P010138"}, Column(Editor, "Product_Detail", "FBarCode"))
        Click("btnDelColor")
        Assert.Equal({"红", "蓝"}, Column(Editor, "Base_Color", "FName"))
        Assert.Empty(Column(Editor, "Product_Detail", "FBarCode"))
        ' Adding the colour again is expected to bring back the row with the 9 and True typed
        ' before, not a blank one.
        Click("btnAddColor")
        AssertValues({"P010138", 9, True}, {Detail(0, "FBarCode"), Detail(0, "FMaxStockNumber"), Detail(0, "FMemberDiscount")})
        Click("btnAddAllSize")
        Assert.Empty(Column(Editor, "Base_Size", "FName"))
        Assert.Equal({"P010138", "P010139"}, Column(Editor, "Product_Detail", "FBarCode"))
        Click("btnAddAllColor")
        Assert.Equal(4, Detail.Rows.Count)
        ' Removing one size puts 39码 back on offer, and removing all colours leaves no detail
        ' rows. Colours are sorted because their order is not what is checked.
        Click("btnDelSize")
        Click("btnDelAllColor")
        Assert.Equal({"39码", "红", "蓝"}, Column(Editor, "Base_Size", "FName").Concat(Column(Editor, "Base_Color", "FName").OrderBy(Function(S) S)))
        Assert.Empty(Column(Editor, "Product_Detail", "FBarCode"))
        Click("btnDelAllSize")
        Assert.Equal(2, Column(Editor, "Base_Size", "FName").Length)
        Assert.True(Editor.Save())
    End Sub

    <Fact>
    Public Sub BarcodesAreRebuiltOnYes()
        Dim Editor As Easy.Win.EasyBase.DataEditor = EasyBase.OpenEditor("Mat", 1)
        ' Setting FCode through ItemValue, unlike the event above, leaves the barcodes alone. The
        ' rebuild command asks first: No keeps the A100 barcodes and Yes writes C300 ones.
        Editor.ItemValue("FCode") = "C300"
        Answer(No)
        BaseEvents.RaiseBasicDataEditorCommandClick(Editor, "btnReBuildBarCode")
        Assert.Equal({"A1000138", "A1000139"}, Column(Editor, "Product_Detail", "FBarCode"))
        Answer(Yes)
        BaseEvents.RaiseBasicDataEditorCommandClick(Editor, "btnReBuildBarCode")
        Assert.Equal({"C3000138", "C3000139"}, Column(Editor, "Product_Detail", "FBarCode"))
    End Sub

    <Fact>
    Public Sub LabelIsPrintedOrPreviewedInItsTemplateAsOftenAsTheStock()
        Dim Editor As Easy.Win.EasyBase.DataEditor = EasyBase.OpenEditor("Mat", 1)
        Dim PrintFile As String = ConfigurationManager.AppSettings("PrintFile")
        ' File.Delete does nothing when the file is absent. Starting without the file lets the
        ' Cancel case show that nothing was printed.
        File.Delete(PrintFile)
        ' Builds a reply for the template list that selects the row whose first cell is the
        ' template and confirms.
        Dim Choose = Function(Template As String) CType(Sub(F As Form)
                                                            Dim List As DataGridView = CType(F, SelectDialog).Grid
                                                            List.ClearSelection()
                                                            List.Rows.Cast(Of DataGridViewRow).First(Function(R) R.Cells(0).Value = Template).Selected = True
                                                            F.DialogResult = DialogResult.OK
                                                        End Sub, Action(Of Form))
        ' The second reply answers whether to preview: Cancel prints nothing, No prints and Yes
        ' previews.
        Answer(Choose("ProdLabel"), Cancel)
        BaseEvents.RaiseBasicDataEditorCommandClick(Editor, "btnPrintLabel")
        Assert.False(File.Exists(PrintFile))
        Answer(Choose("ProdLabel"), No)
        BaseEvents.RaiseBasicDataEditorCommandClick(Editor, "btnPrintLabel")
        Dim Page As String = File.ReadAllText(PrintFile)
        ' Each copy starts with a title line naming the template, so two of them mean two copies,
        ' matching the stock of 2 for colour 1, size 38.
        Assert.Equal(2, Split(Page, "(ProdLabel)").Length - 1)
        Assert.Contains("FBarCode: A1000138", Page)
        Dim Preview As String = Nothing
        Answer(Choose("ProdLabel1"), Yes, Sub(F)
                                             Preview = F.Controls(0).Text
                                             F.DialogResult = DialogResult.OK
                                         End Sub)
        BaseEvents.RaiseBasicDataEditorCommandClick(Editor, "btnPrintLabel")
        ' FProductName is expected to be the category's name 夹克类, not the product's own 夹克.
        For Each Line As String In {"FProductCode: A100", "FProductName: 夹克类", "FColorName: 红", "FSizeName: 38码", "FSizeName2: M", "FFabric: 棉", "FZXBZ1: True", "FBarCode: A1000138"}
            Assert.Contains(Line, Preview)
        Next
    End Sub

    <Fact>
    Public Sub AboutShowsTheProgramsOwnInEveryModule()
        Dim Title As String = Nothing
        Dim Close As Action(Of Form) = Sub(F)
                                           Title = CType(F, frmAbout).Label1.Text
                                           F.DialogResult = DialogResult.OK
                                       End Sub
        ' There is one reply for each of the four About events raised below. The cast fails unless
        ' each window is frmAbout, and Title keeps the last label read.
        Answer(Close, Close, Close, Close)
        EasyBase.EventHandler.RaiseOnAboutClick()
        EasyBill.EventHandler.RaiseOnAboutClick(NewBill("SaleOutput"))
        EasyReport.EventHandler.RaiseOnAboutClick()
        EasyUser.EventHandler.RaiseOnAboutClick()
        Assert.StartsWith("服装鞋业进销存", Title)
    End Sub
End Class
