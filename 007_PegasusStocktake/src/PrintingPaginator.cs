/*
 * Paginates print elements for WPF printing. Each element carries a 1-based page number. GetPage
 * collects the elements for the requested page into a PrintingPageElement sized to PageSize, then
 * measures and arranges it before wrapping it in a DocumentPage.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Documents;

namespace Pegasus.Stocktake
{
    class PrintingPaginator : DocumentPaginator
    {
        List<CPrintElement> elementsToPrint;
        System.Windows.Size pageSize;
        public PrintingPaginator(List<CPrintElement> elements, System.Windows.Size newSize)
        {
            elementsToPrint = elements;
            pageSize = newSize;
        }
        public override DocumentPage GetPage(int pageNumber)
        {
            // The paginator's pageNumber is zero-based while ElementPage starts at 1, so page 0
            // takes the elements marked 1.
            PrintingPageElement page = new PrintingPageElement(elementsToPrint.FindAll(x => x.ElementPage == (pageNumber + 1))) { Width = PageSize.Width, Height = PageSize.Height };
            page.Measure(PageSize);
            page.Arrange(new System.Windows.Rect(new System.Windows.Point(0, 0), PageSize));
            return new DocumentPage(page);
        }
        public override bool IsPageCountValid
        {
            get { return true; }
        }
        public override int PageCount
        {
            // The highest page number among the elements is the count; with an empty list Max
            // throws InvalidOperationException.
            get { return elementsToPrint.Max(x => x.ElementPage); }
        }
        public override System.Windows.Size PageSize
        {
            get { return pageSize; }
            set { pageSize = value; }
        }
        public override IDocumentPaginatorSource Source
        {
            get { return null; }
        }

    }
}
