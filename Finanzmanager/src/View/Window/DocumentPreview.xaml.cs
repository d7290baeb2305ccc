/*
 * A preview window that binds to itself and carries an arbitrary Model object. Setting
 * HasValidLicense to false hides PDF, XLSX and CSV export, stops the document map from showing
 * automatically, and adds a ribbon action that removes the document map button. Setting it to true
 * changes nothing, and nothing undoes the restriction.
 */
using System.Collections.ObjectModel;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Bars;
using DevExpress.XtraPrinting;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaction logic for DocumentPreview.xaml
    /// </summary>
    public partial class DocumentPreview : ThemedWindow
    {
        public object Model { get; set; }

        public DocumentPreview()
        {
            InitializeComponent();
            DataContext = this;
        }

        public bool HasValidLicense
        {
            set
            {
                if (!value)
                {
                    // hide some export formats
                    DocumentPreviewControl.HiddenExportFormats.Add(ExportFormat.Pdf);
                    DocumentPreviewControl.HiddenExportFormats.Add(ExportFormat.Xlsx);
                    DocumentPreviewControl.HiddenExportFormats.Add(ExportFormat.Csv);
                    // prevent the DocumentMap from being shown by default
                    DocumentPreviewControl.AutoShowDocumentMap = false;
                    // hide the DocumentMap button
                    ObservableCollection<IControllerAction> CommandCollection = DocumentPreviewControl.CommandProvider.RibbonActions;
                    // The action targets the ribbon element named bDocumentMap, and it takes
                    // effect through the preview's command provider.
                    RemoveAction removeAction = new RemoveAction();
                    removeAction.ElementName = "bDocumentMap";
                    CommandCollection.Add(removeAction);
                }
            }
        }
    }
}
