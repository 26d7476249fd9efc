namespace NFSE.NFSePrefeituraDravorix {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="Nota", Namespace="http://tempuri.org")]
    public partial class Nota : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        private string sRetornoField;
        
        private string sContribuinteField;
        
        private int iReciboField;
        
        private string dDataReciboField;
        
        private int iNotaField;
        
        private string sSerieField;
        
        private string dDataEmissaoField;
        
        private string sCodigoVerificadorField;
        
        private string sSituacaoField;
        
        private string sStField;
        
        private string sTributacaoField;
        
        private decimal nValorTotalField;
        
        private decimal nValorIssField;
        
        private decimal nValorBaseCalculoField;
        
        private Tomador tTomadorField;
        
        private int iLinhasField;
        
        private decimal nIrAliquotaField;
        
        private decimal nIrValorField;
        
        private decimal nPisPasepField;
        
        private decimal nCofinsField;
        
        private decimal nInssField;
        
        private decimal nCsllField;
        
        private Itens[] tItensField;
        
        private string sObservacao1Field;
        
        private string sObservacao2Field;
        
        private string sObservacao3Field;
        
        private string sObservacao4Field;
        
        private string sObservacao5Field;
        
        private string sObservacao6Field;
        
        private string sObservacao7Field;
        
        private string sObservacao8Field;
        
        private string sObservacao9Field;
        
        private string sObservacao10Field;
        
        [global::System.ComponentModel.BrowsableAttribute(false)]
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false)]
        public string sRetorno {
            get {
                return this.sRetornoField;
            }
            set {
                if ((object.ReferenceEquals(this.sRetornoField, value) != true)) {
                    this.sRetornoField = value;
                    this.RaisePropertyChanged("sRetorno");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=1)]
        public string sContribuinte {
            get {
                return this.sContribuinteField;
            }
            set {
                if ((object.ReferenceEquals(this.sContribuinteField, value) != true)) {
                    this.sContribuinteField = value;
                    this.RaisePropertyChanged("sContribuinte");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=2)]
        public int iRecibo {
            get {
                return this.iReciboField;
            }
            set {
                if ((this.iReciboField.Equals(value) != true)) {
                    this.iReciboField = value;
                    this.RaisePropertyChanged("iRecibo");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=3)]
        public string dDataRecibo {
            get {
                return this.dDataReciboField;
            }
            set {
                if ((object.ReferenceEquals(this.dDataReciboField, value) != true)) {
                    this.dDataReciboField = value;
                    this.RaisePropertyChanged("dDataRecibo");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=4)]
        public int iNota {
            get {
                return this.iNotaField;
            }
            set {
                if ((this.iNotaField.Equals(value) != true)) {
                    this.iNotaField = value;
                    this.RaisePropertyChanged("iNota");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=5)]
        public string sSerie {
            get {
                return this.sSerieField;
            }
            set {
                if ((object.ReferenceEquals(this.sSerieField, value) != true)) {
                    this.sSerieField = value;
                    this.RaisePropertyChanged("sSerie");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=6)]
        public string dDataEmissao {
            get {
                return this.dDataEmissaoField;
            }
            set {
                if ((object.ReferenceEquals(this.dDataEmissaoField, value) != true)) {
                    this.dDataEmissaoField = value;
                    this.RaisePropertyChanged("dDataEmissao");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=7)]
        public string sCodigoVerificador {
            get {
                return this.sCodigoVerificadorField;
            }
            set {
                if ((object.ReferenceEquals(this.sCodigoVerificadorField, value) != true)) {
                    this.sCodigoVerificadorField = value;
                    this.RaisePropertyChanged("sCodigoVerificador");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=8)]
        public string sSituacao {
            get {
                return this.sSituacaoField;
            }
            set {
                if ((object.ReferenceEquals(this.sSituacaoField, value) != true)) {
                    this.sSituacaoField = value;
                    this.RaisePropertyChanged("sSituacao");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=9)]
        public string sSt {
            get {
                return this.sStField;
            }
            set {
                if ((object.ReferenceEquals(this.sStField, value) != true)) {
                    this.sStField = value;
                    this.RaisePropertyChanged("sSt");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=10)]
        public string sTributacao {
            get {
                return this.sTributacaoField;
            }
            set {
                if ((object.ReferenceEquals(this.sTributacaoField, value) != true)) {
                    this.sTributacaoField = value;
                    this.RaisePropertyChanged("sTributacao");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=11)]
        public decimal nValorTotal {
            get {
                return this.nValorTotalField;
            }
            set {
                if ((this.nValorTotalField.Equals(value) != true)) {
                    this.nValorTotalField = value;
                    this.RaisePropertyChanged("nValorTotal");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=12)]
        public decimal nValorIss {
            get {
                return this.nValorIssField;
            }
            set {
                if ((this.nValorIssField.Equals(value) != true)) {
                    this.nValorIssField = value;
                    this.RaisePropertyChanged("nValorIss");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=13)]
        public decimal nValorBaseCalculo {
            get {
                return this.nValorBaseCalculoField;
            }
            set {
                if ((this.nValorBaseCalculoField.Equals(value) != true)) {
                    this.nValorBaseCalculoField = value;
                    this.RaisePropertyChanged("nValorBaseCalculo");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=14)]
        public Tomador tTomador {
            get {
                return this.tTomadorField;
            }
            set {
                if ((object.ReferenceEquals(this.tTomadorField, value) != true)) {
                    this.tTomadorField = value;
                    this.RaisePropertyChanged("tTomador");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=15)]
        public int iLinhas {
            get {
                return this.iLinhasField;
            }
            set {
                if ((this.iLinhasField.Equals(value) != true)) {
                    this.iLinhasField = value;
                    this.RaisePropertyChanged("iLinhas");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=16)]
        public decimal nIrAliquota {
            get {
                return this.nIrAliquotaField;
            }
            set {
                if ((this.nIrAliquotaField.Equals(value) != true)) {
                    this.nIrAliquotaField = value;
                    this.RaisePropertyChanged("nIrAliquota");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=17)]
        public decimal nIrValor {
            get {
                return this.nIrValorField;
            }
            set {
                if ((this.nIrValorField.Equals(value) != true)) {
                    this.nIrValorField = value;
                    this.RaisePropertyChanged("nIrValor");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=18)]
        public decimal nPisPasep {
            get {
                return this.nPisPasepField;
            }
            set {
                if ((this.nPisPasepField.Equals(value) != true)) {
                    this.nPisPasepField = value;
                    this.RaisePropertyChanged("nPisPasep");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=19)]
        public decimal nCofins {
            get {
                return this.nCofinsField;
            }
            set {
                if ((this.nCofinsField.Equals(value) != true)) {
                    this.nCofinsField = value;
                    this.RaisePropertyChanged("nCofins");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=20)]
        public decimal nInss {
            get {
                return this.nInssField;
            }
            set {
                if ((this.nInssField.Equals(value) != true)) {
                    this.nInssField = value;
                    this.RaisePropertyChanged("nInss");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=21)]
        public decimal nCsll {
            get {
                return this.nCsllField;
            }
            set {
                if ((this.nCsllField.Equals(value) != true)) {
                    this.nCsllField = value;
                    this.RaisePropertyChanged("nCsll");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=22)]
        public Itens[] tItens {
            get {
                return this.tItensField;
            }
            set {
                if ((object.ReferenceEquals(this.tItensField, value) != true)) {
                    this.tItensField = value;
                    this.RaisePropertyChanged("tItens");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=23)]
        public string sObservacao1 {
            get {
                return this.sObservacao1Field;
            }
            set {
                if ((object.ReferenceEquals(this.sObservacao1Field, value) != true)) {
                    this.sObservacao1Field = value;
                    this.RaisePropertyChanged("sObservacao1");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=24)]
        public string sObservacao2 {
            get {
                return this.sObservacao2Field;
            }
            set {
                if ((object.ReferenceEquals(this.sObservacao2Field, value) != true)) {
                    this.sObservacao2Field = value;
                    this.RaisePropertyChanged("sObservacao2");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=25)]
        public string sObservacao3 {
            get {
                return this.sObservacao3Field;
            }
            set {
                if ((object.ReferenceEquals(this.sObservacao3Field, value) != true)) {
                    this.sObservacao3Field = value;
                    this.RaisePropertyChanged("sObservacao3");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=26)]
        public string sObservacao4 {
            get {
                return this.sObservacao4Field;
            }
            set {
                if ((object.ReferenceEquals(this.sObservacao4Field, value) != true)) {
                    this.sObservacao4Field = value;
                    this.RaisePropertyChanged("sObservacao4");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=27)]
        public string sObservacao5 {
            get {
                return this.sObservacao5Field;
            }
            set {
                if ((object.ReferenceEquals(this.sObservacao5Field, value) != true)) {
                    this.sObservacao5Field = value;
                    this.RaisePropertyChanged("sObservacao5");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=28)]
        public string sObservacao6 {
            get {
                return this.sObservacao6Field;
            }
            set {
                if ((object.ReferenceEquals(this.sObservacao6Field, value) != true)) {
                    this.sObservacao6Field = value;
                    this.RaisePropertyChanged("sObservacao6");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=29)]
        public string sObservacao7 {
            get {
                return this.sObservacao7Field;
            }
            set {
                if ((object.ReferenceEquals(this.sObservacao7Field, value) != true)) {
                    this.sObservacao7Field = value;
                    this.RaisePropertyChanged("sObservacao7");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=30)]
        public string sObservacao8 {
            get {
                return this.sObservacao8Field;
            }
            set {
                if ((object.ReferenceEquals(this.sObservacao8Field, value) != true)) {
                    this.sObservacao8Field = value;
                    this.RaisePropertyChanged("sObservacao8");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=31)]
        public string sObservacao9 {
            get {
                return this.sObservacao9Field;
            }
            set {
                if ((object.ReferenceEquals(this.sObservacao9Field, value) != true)) {
                    this.sObservacao9Field = value;
                    this.RaisePropertyChanged("sObservacao9");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=32)]
        public string sObservacao10 {
            get {
                return this.sObservacao10Field;
            }
            set {
                if ((object.ReferenceEquals(this.sObservacao10Field, value) != true)) {
                    this.sObservacao10Field = value;
                    this.RaisePropertyChanged("sObservacao10");
                }
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="Tomador", Namespace="http://tempuri.org")]
    public partial class Tomador : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        private string sCPFTomadorField;
        
        private string sNomeTomadorField;
        
        private string sCidadeTomadorField;
        
        private string sEnderecoTomadorField;
        
        private string sEmailTomadorField;
        
        private string sUfTomadorField;
        
        private string sTipoTomadorField;
        
        [global::System.ComponentModel.BrowsableAttribute(false)]
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false)]
        public string sCPFTomador {
            get {
                return this.sCPFTomadorField;
            }
            set {
                if ((object.ReferenceEquals(this.sCPFTomadorField, value) != true)) {
                    this.sCPFTomadorField = value;
                    this.RaisePropertyChanged("sCPFTomador");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false)]
        public string sNomeTomador {
            get {
                return this.sNomeTomadorField;
            }
            set {
                if ((object.ReferenceEquals(this.sNomeTomadorField, value) != true)) {
                    this.sNomeTomadorField = value;
                    this.RaisePropertyChanged("sNomeTomador");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=2)]
        public string sCidadeTomador {
            get {
                return this.sCidadeTomadorField;
            }
            set {
                if ((object.ReferenceEquals(this.sCidadeTomadorField, value) != true)) {
                    this.sCidadeTomadorField = value;
                    this.RaisePropertyChanged("sCidadeTomador");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=3)]
        public string sEnderecoTomador {
            get {
                return this.sEnderecoTomadorField;
            }
            set {
                if ((object.ReferenceEquals(this.sEnderecoTomadorField, value) != true)) {
                    this.sEnderecoTomadorField = value;
                    this.RaisePropertyChanged("sEnderecoTomador");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=4)]
        public string sEmailTomador {
            get {
                return this.sEmailTomadorField;
            }
            set {
                if ((object.ReferenceEquals(this.sEmailTomadorField, value) != true)) {
                    this.sEmailTomadorField = value;
                    this.RaisePropertyChanged("sEmailTomador");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=5)]
        public string sUfTomador {
            get {
                return this.sUfTomadorField;
            }
            set {
                if ((object.ReferenceEquals(this.sUfTomadorField, value) != true)) {
                    this.sUfTomadorField = value;
                    this.RaisePropertyChanged("sUfTomador");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=6)]
        public string sTipoTomador {
            get {
                return this.sTipoTomadorField;
            }
            set {
                if ((object.ReferenceEquals(this.sTipoTomadorField, value) != true)) {
                    this.sTipoTomadorField = value;
                    this.RaisePropertyChanged("sTipoTomador");
                }
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="Itens", Namespace="http://tempuri.org")]
    public partial class Itens : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        private int iSequenciaField;
        
        private int iServicoField;
        
        private string sCNAEField;
        
        private decimal nValorServicoField;
        
        private string sDescricaoField;
        
        private decimal nAliquotaField;
        
        private decimal nValorIssField;
        
        private decimal nValorTotalField;
        
        [global::System.ComponentModel.BrowsableAttribute(false)]
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true)]
        public int iSequencia {
            get {
                return this.iSequenciaField;
            }
            set {
                if ((this.iSequenciaField.Equals(value) != true)) {
                    this.iSequenciaField = value;
                    this.RaisePropertyChanged("iSequencia");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true)]
        public int iServico {
            get {
                return this.iServicoField;
            }
            set {
                if ((this.iServicoField.Equals(value) != true)) {
                    this.iServicoField = value;
                    this.RaisePropertyChanged("iServico");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false)]
        public string sCNAE {
            get {
                return this.sCNAEField;
            }
            set {
                if ((object.ReferenceEquals(this.sCNAEField, value) != true)) {
                    this.sCNAEField = value;
                    this.RaisePropertyChanged("sCNAE");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=3)]
        public decimal nValorServico {
            get {
                return this.nValorServicoField;
            }
            set {
                if ((this.nValorServicoField.Equals(value) != true)) {
                    this.nValorServicoField = value;
                    this.RaisePropertyChanged("nValorServico");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=4)]
        public string sDescricao {
            get {
                return this.sDescricaoField;
            }
            set {
                if ((object.ReferenceEquals(this.sDescricaoField, value) != true)) {
                    this.sDescricaoField = value;
                    this.RaisePropertyChanged("sDescricao");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=5)]
        public decimal nAliquota {
            get {
                return this.nAliquotaField;
            }
            set {
                if ((this.nAliquotaField.Equals(value) != true)) {
                    this.nAliquotaField = value;
                    this.RaisePropertyChanged("nAliquota");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=6)]
        public decimal nValorIss {
            get {
                return this.nValorIssField;
            }
            set {
                if ((this.nValorIssField.Equals(value) != true)) {
                    this.nValorIssField = value;
                    this.RaisePropertyChanged("nValorIss");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=7)]
        public decimal nValorTotal {
            get {
                return this.nValorTotalField;
            }
            set {
                if ((this.nValorTotalField.Equals(value) != true)) {
                    this.nValorTotalField = value;
                    this.RaisePropertyChanged("nValorTotal");
                }
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="CancelamentoNota", Namespace="http://tempuri.org")]
    public partial class CancelamentoNota : object, System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged {
        
        [System.NonSerializedAttribute()]
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        private string sRetornoCancField;
        
        private string sContribuinteCancField;
        
        private int iNotaCancField;
        
        private string sSerieCancField;
        
        private string dDataCancelamentoField;
        
        private string sMotivoCancField;
        
        [global::System.ComponentModel.BrowsableAttribute(false)]
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false)]
        public string sRetornoCanc {
            get {
                return this.sRetornoCancField;
            }
            set {
                if ((object.ReferenceEquals(this.sRetornoCancField, value) != true)) {
                    this.sRetornoCancField = value;
                    this.RaisePropertyChanged("sRetornoCanc");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=1)]
        public string sContribuinteCanc {
            get {
                return this.sContribuinteCancField;
            }
            set {
                if ((object.ReferenceEquals(this.sContribuinteCancField, value) != true)) {
                    this.sContribuinteCancField = value;
                    this.RaisePropertyChanged("sContribuinteCanc");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, Order=2)]
        public int iNotaCanc {
            get {
                return this.iNotaCancField;
            }
            set {
                if ((this.iNotaCancField.Equals(value) != true)) {
                    this.iNotaCancField = value;
                    this.RaisePropertyChanged("iNotaCanc");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=3)]
        public string sSerieCanc {
            get {
                return this.sSerieCancField;
            }
            set {
                if ((object.ReferenceEquals(this.sSerieCancField, value) != true)) {
                    this.sSerieCancField = value;
                    this.RaisePropertyChanged("sSerieCanc");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=4)]
        public string dDataCancelamento {
            get {
                return this.dDataCancelamentoField;
            }
            set {
                if ((object.ReferenceEquals(this.dDataCancelamentoField, value) != true)) {
                    this.dDataCancelamentoField = value;
                    this.RaisePropertyChanged("dDataCancelamento");
                }
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute(IsRequired=true, EmitDefaultValue=false, Order=5)]
        public string sMotivoCanc {
            get {
                return this.sMotivoCancField;
            }
            set {
                if ((object.ReferenceEquals(this.sMotivoCancField, value) != true)) {
                    this.sMotivoCancField = value;
                    this.RaisePropertyChanged("sMotivoCanc");
                }
            }
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected void RaisePropertyChanged(string propertyName) {
            System.ComponentModel.PropertyChangedEventHandler propertyChanged = this.PropertyChanged;
            if ((propertyChanged != null)) {
                propertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class ConsultaNotaRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Name="ConsultaNota", Namespace="http://tempuri.org", Order=0)]
        public NFSE.NFSePrefeituraDravorix.ConsultaNotaRequestBody Body;
        
        public ConsultaNotaRequest() {
        }
        
        public ConsultaNotaRequest(NFSE.NFSePrefeituraDravorix.ConsultaNotaRequestBody Body) {
            this.Body = Body;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://tempuri.org")]
    public partial class ConsultaNotaRequestBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public int iCMC;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=1)]
        public string sLogin;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=2)]
        public string sSenha;
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public int iNota;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=4)]
        public string sCPFCNPJ;
        
        public ConsultaNotaRequestBody() {
        }
        
        public ConsultaNotaRequestBody(int iCMC, string sLogin, string sSenha, int iNota, string sCPFCNPJ) {
            this.iCMC = iCMC;
            this.sLogin = sLogin;
            this.sSenha = sSenha;
            this.iNota = iNota;
            this.sCPFCNPJ = sCPFCNPJ;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class ConsultaNotaResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Name="ConsultaNotaResponse", Namespace="http://tempuri.org", Order=0)]
        public NFSE.NFSePrefeituraDravorix.ConsultaNotaResponseBody Body;
        
        public ConsultaNotaResponse() {
        }
        
        public ConsultaNotaResponse(NFSE.NFSePrefeituraDravorix.ConsultaNotaResponseBody Body) {
            this.Body = Body;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://tempuri.org")]
    public partial class ConsultaNotaResponseBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public NFSE.NFSePrefeituraDravorix.Nota[] ConsultaNotaResult;
        
        public ConsultaNotaResponseBody() {
        }
        
        public ConsultaNotaResponseBody(NFSE.NFSePrefeituraDravorix.Nota[] ConsultaNotaResult) {
            this.ConsultaNotaResult = ConsultaNotaResult;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public partial class ConsultaNotaporRPSRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Name="ConsultaNotaporRPS", Namespace="http://tempuri.org", Order=0)]
        public NFSE.NFSePrefeituraDravorix.ConsultaNotaporRPSRequestBody Body;
        
        public ConsultaNotaporRPSRequest() {
        }
        
        public ConsultaNotaporRPSRequest(NFSE.NFSePrefeituraDravorix.ConsultaNotaporRPSRequestBody Body) {
            this.Body = Body;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://tempuri.org")]
    public partial class ConsultaNotaporRPSRequestBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public int iCMC;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=1)]
        public string sLogin;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=2)]
        public string sSenha;
        
        [System.Runtime.Serialization.DataMemberAttribute(Order=3)]
        public int iRPS;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=4)]
        public string sCPFCNPJ;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=5)]
        public string dDataRecibo;
        
        public ConsultaNotaporRPSRequestBody() {
        }
        
        public ConsultaNotaporRPSRequestBody(int iCMC, string sLogin, string sSenha, int iRPS, string sCPFCNPJ, string dDataRecibo) {
            this.iCMC = iCMC;
            this.sLogin = sLogin;
            this.sSenha = sSenha;
            this.iRPS = iRPS;
            this.sCPFCNPJ = sCPFCNPJ;
            this.dDataRecibo = dDataRecibo;
        }
    }
}
