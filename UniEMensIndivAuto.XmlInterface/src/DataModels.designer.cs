namespace UniEMensIndivAuto.XmlInterface {
    using System.Xml.Serialization;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
    public class DocumentElement {
        
        private DocumentElementPosContributiva[] itemsField;
        
        [System.Xml.Serialization.XmlElementAttribute("PosContributiva", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public DocumentElementPosContributiva[] Items {
            get {
                return this.itemsField;
            }
            set {
                this.itemsField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    public class DocumentElementPosContributiva {
        
        private string matricolaField;
        
        private string annoMeseField;
        
        private string cSCField;
        
        private string stringaCAField;
        
        private string sedeCompetenteField;
        
        private string raccULField;
        
        private string codiceFiscaleAziendaField;
        
        private string dataInizioAttivitaField;
        
        private string dataPrelievoCarContrPCField;
        
        private string dataVariazioneStatoField;
        
        private string tipoCessazioneField;
        
        private string presenzaSospensioniField;
        
        private string periodiInterruzioneField;
        
        private string unitaProduttiveField;
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string Matricola {
            get {
                return this.matricolaField;
            }
            set {
                this.matricolaField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string AnnoMese {
            get {
                return this.annoMeseField;
            }
            set {
                this.annoMeseField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string CSC {
            get {
                return this.cSCField;
            }
            set {
                this.cSCField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string StringaCA {
            get {
                return this.stringaCAField;
            }
            set {
                this.stringaCAField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string SedeCompetente {
            get {
                return this.sedeCompetenteField;
            }
            set {
                this.sedeCompetenteField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string RaccUL {
            get {
                return this.raccULField;
            }
            set {
                this.raccULField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string CodiceFiscaleAzienda {
            get {
                return this.codiceFiscaleAziendaField;
            }
            set {
                this.codiceFiscaleAziendaField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string DataInizioAttivita {
            get {
                return this.dataInizioAttivitaField;
            }
            set {
                this.dataInizioAttivitaField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string DataPrelievoCarContrPC {
            get {
                return this.dataPrelievoCarContrPCField;
            }
            set {
                this.dataPrelievoCarContrPCField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string DataVariazioneStato {
            get {
                return this.dataVariazioneStatoField;
            }
            set {
                this.dataVariazioneStatoField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string TipoCessazione {
            get {
                return this.tipoCessazioneField;
            }
            set {
                this.tipoCessazioneField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string PresenzaSospensioni {
            get {
                return this.presenzaSospensioniField;
            }
            set {
                this.presenzaSospensioniField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string PeriodiInterruzione {
            get {
                return this.periodiInterruzioneField;
            }
            set {
                this.periodiInterruzioneField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string UnitaProduttive {
            get {
                return this.unitaProduttiveField;
            }
            set {
                this.unitaProduttiveField = value;
            }
        }
    }
}
