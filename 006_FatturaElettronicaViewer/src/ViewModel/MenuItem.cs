using FatturaElettronicaCommon;
using FatturaElettronicaDB.Model;
using System.Collections.ObjectModel;

namespace FatturaElettronicaViewer.ViewModel
{
    public enum TipoMenuItem
    {
        Profilo,
        DaInviare,
        Inviate,
        Ricevute
    }

    /// <summary>
    /// A node of the profile tree: a profile, or one of its views (to send, sent, received).
    /// Selecting a node in the tree selects it in the main view model.
    /// </summary>
    public class MenuItem : NotifyUIBase
    {
        private readonly MainWindowVM _vm;
        private bool _isExpanded;
        private bool _isSelected;

        public MenuItem(MainWindowVM vm)
        {
            _vm = vm;
            Items = new ObservableCollection<MenuItem>();
        }

        public ProfiloUtente ProfiloUtente { get; set; }

        public string NomeItem { get; set; }

        public TipoMenuItem TipoItem { get; set; }

        public MenuItem ItemPadre { get; set; }

        public ObservableCollection<MenuItem> Items { get; set; }

        public bool IsExpanded
        {
            get { return _isExpanded; }
            set
            {
                _isExpanded = value;
                RaisePropertyChanged(() => IsExpanded);
            }
        }

        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                _isSelected = value;
                RaisePropertyChanged(() => IsSelected);
                if (value)
                {
                    _vm.ProfiloSelezionato = this;
                }
            }
        }
    }
}
