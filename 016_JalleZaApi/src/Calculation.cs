namespace JalleZa.Api
{
    using System = global::System;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class Calculation : System.ComponentModel.INotifyPropertyChanged, IRangeComputable
    {
        private int _id;
        private int? _lifespan;
        private int _projectId;
        private bool _isComparison;
        private int? _folderId;
        private string _name;
        private string _description;
        private System.DateTime _assesmentDate;
        private int? _year;
        private CalculationStatus _status;
        private System.Guid _apiKey;
        private System.Collections.ObjectModel.ObservableCollection<CalculationGroup> _calculationGroups;
        private RangeValue _costRangeValue;
        private RangeValue _mpgCostRangeValue;
        private RangeValue _co2EmbodiedRangeValue;
        private RangeValue _co2SequesteredRangeValue;
        private RangeValue _weightRangeValue;
        private RangeValue _aRangeValue;
        private RangeValue _bRangeValue;
        private RangeValue _cRangeValue;
        private RangeValue _dRangeValue;
        private Inventory _inventoryTemporary;
        private int? _inventoryId;
        private Inventory _inventory;
        
        [Newtonsoft.Json.JsonProperty("Id", Required = Newtonsoft.Json.Required.Always)]
        public int Id
        {
            get
            {
                return _id;
            }
            
            set
            {
                if (_id != value)
                {
                    _id = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Lifespan", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public int? Lifespan
        {
            get
            {
                return _lifespan;
            }
            
            set
            {
                if (_lifespan != value)
                {
                    _lifespan = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ProjectId", Required = Newtonsoft.Json.Required.Always)]
        public int ProjectId
        {
            get
            {
                return _projectId;
            }
            
            set
            {
                if (_projectId != value)
                {
                    _projectId = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("IsComparison", Required = Newtonsoft.Json.Required.Always)]
        public bool IsComparison
        {
            get
            {
                return _isComparison;
            }
            
            set
            {
                if (_isComparison != value)
                {
                    _isComparison = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("FolderId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public int? FolderId
        {
            get
            {
                return _folderId;
            }
            
            set
            {
                if (_folderId != value)
                {
                    _folderId = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Name", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public string Name
        {
            get
            {
                return _name;
            }
            
            set
            {
                if (_name != value)
                {
                    _name = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Description", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public string Description
        {
            get
            {
                return _description;
            }
            
            set
            {
                if (_description != value)
                {
                    _description = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("AssesmentDate", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
        public System.DateTime AssesmentDate
        {
            get
            {
                return _assesmentDate;
            }
            
            set
            {
                if (_assesmentDate != value)
                {
                    _assesmentDate = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Year", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public int? Year
        {
            get
            {
                return _year;
            }
            
            set
            {
                if (_year != value)
                {
                    _year = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Status", Required = Newtonsoft.Json.Required.Always)]
        public CalculationStatus Status
        {
            get
            {
                return _status;
            }
            
            set
            {
                if (_status != value)
                {
                    _status = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ApiKey", Required = Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings = true)]
        public System.Guid ApiKey
        {
            get
            {
                return _apiKey;
            }
            
            set
            {
                if (_apiKey != value)
                {
                    _apiKey = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("CalculationGroups", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public System.Collections.ObjectModel.ObservableCollection<CalculationGroup> CalculationGroups
        {
            get
            {
                return _calculationGroups;
            }
            
            set
            {
                if (_calculationGroups != value)
                {
                    _calculationGroups = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("CostRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue CostRangeValue
        {
            get
            {
                return _costRangeValue;
            }
            
            set
            {
                if (_costRangeValue != value)
                {
                    _costRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("MpgCostRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue MpgCostRangeValue
        {
            get
            {
                return _mpgCostRangeValue;
            }
            
            set
            {
                if (_mpgCostRangeValue != value)
                {
                    _mpgCostRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Co2EmbodiedRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue Co2EmbodiedRangeValue
        {
            get
            {
                return _co2EmbodiedRangeValue;
            }
            
            set
            {
                if (_co2EmbodiedRangeValue != value)
                {
                    _co2EmbodiedRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Co2SequesteredRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue Co2SequesteredRangeValue
        {
            get
            {
                return _co2SequesteredRangeValue;
            }
            
            set
            {
                if (_co2SequesteredRangeValue != value)
                {
                    _co2SequesteredRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("WeightRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue WeightRangeValue
        {
            get
            {
                return _weightRangeValue;
            }
            
            set
            {
                if (_weightRangeValue != value)
                {
                    _weightRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ARangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue ARangeValue
        {
            get
            {
                return _aRangeValue;
            }
            
            set
            {
                if (_aRangeValue != value)
                {
                    _aRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("BRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue BRangeValue
        {
            get
            {
                return _bRangeValue;
            }
            
            set
            {
                if (_bRangeValue != value)
                {
                    _bRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("CRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue CRangeValue
        {
            get
            {
                return _cRangeValue;
            }
            
            set
            {
                if (_cRangeValue != value)
                {
                    _cRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("DRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue DRangeValue
        {
            get
            {
                return _dRangeValue;
            }
            
            set
            {
                if (_dRangeValue != value)
                {
                    _dRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("InventoryTemporary", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public Inventory InventoryTemporary
        {
            get
            {
                return _inventoryTemporary;
            }
            
            set
            {
                if (_inventoryTemporary != value)
                {
                    _inventoryTemporary = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("InventoryId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public int? InventoryId
        {
            get
            {
                return _inventoryId;
            }
            
            set
            {
                if (_inventoryId != value)
                {
                    _inventoryId = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Inventory", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public Inventory Inventory
        {
            get
            {
                return _inventory;
            }
            
            set
            {
                if (_inventory != value)
                {
                    _inventory = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        public string ToJson() 
        {
            return Newtonsoft.Json.JsonConvert.SerializeObject(this, new Newtonsoft.Json.JsonSerializerSettings() { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public static Calculation FromJson(string data)
        {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<Calculation>(data, new Newtonsoft.Json.JsonSerializerSettings() { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
    
        protected virtual void RaisePropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class CalculationGroup : System.ComponentModel.INotifyPropertyChanged
    {
        private int _id;
        private int _calculationId;
        private bool _isComparison;
        private int? _parentId;
        private System.Collections.ObjectModel.ObservableCollection<CalculationGroupComponent> _components;
        private System.Collections.ObjectModel.ObservableCollection<CalculationGroup> _groups;
        private CalculationGroup _parent;
        private Calculation _calculation;
        private string _name;
        private int _ordinal;
        private int? _lifespan;
        private RangeValue _costRangeValue;
        private RangeValue _mpgCostRangeValue;
        private RangeValue _co2EmbodiedRangeValue;
        private RangeValue _co2SequesteredRangeValue;
        private RangeValue _weightRangeValue;
        private RangeValue _aRangeValue;
        private RangeValue _bRangeValue;
        private RangeValue _cRangeValue;
        private RangeValue _dRangeValue;
        
        [Newtonsoft.Json.JsonProperty("Id", Required = Newtonsoft.Json.Required.Always)]
        public int Id
        {
            get
            {
                return _id;
            }
            
            set
            {
                if (_id != value)
                {
                    _id = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("CalculationId", Required = Newtonsoft.Json.Required.Always)]
        public int CalculationId
        {
            get
            {
                return _calculationId;
            }
            
            set
            {
                if (_calculationId != value)
                {
                    _calculationId = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("IsComparison", Required = Newtonsoft.Json.Required.Always)]
        public bool IsComparison
        {
            get
            {
                return _isComparison;
            }
            
            set
            {
                if (_isComparison != value)
                {
                    _isComparison = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ParentId", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public int? ParentId
        {
            get
            {
                return _parentId;
            }
            
            set
            {
                if (_parentId != value)
                {
                    _parentId = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Components", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public System.Collections.ObjectModel.ObservableCollection<CalculationGroupComponent> Components
        {
            get
            {
                return _components;
            }
            
            set
            {
                if (_components != value)
                {
                    _components = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Groups", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public System.Collections.ObjectModel.ObservableCollection<CalculationGroup> Groups
        {
            get
            {
                return _groups;
            }
            
            set
            {
                if (_groups != value)
                {
                    _groups = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Parent", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public CalculationGroup Parent
        {
            get
            {
                return _parent;
            }
            
            set
            {
                if (_parent != value)
                {
                    _parent = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Calculation", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public Calculation Calculation
        {
            get
            {
                return _calculation;
            }
            
            set
            {
                if (_calculation != value)
                {
                    _calculation = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Name", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public string Name
        {
            get
            {
                return _name;
            }
            
            set
            {
                if (_name != value)
                {
                    _name = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Ordinal", Required = Newtonsoft.Json.Required.Always)]
        public int Ordinal
        {
            get
            {
                return _ordinal;
            }
            
            set
            {
                if (_ordinal != value)
                {
                    _ordinal = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Lifespan", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public int? Lifespan
        {
            get
            {
                return _lifespan;
            }
            
            set
            {
                if (_lifespan != value)
                {
                    _lifespan = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("CostRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue CostRangeValue
        {
            get
            {
                return _costRangeValue;
            }
            
            set
            {
                if (_costRangeValue != value)
                {
                    _costRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("MpgCostRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue MpgCostRangeValue
        {
            get
            {
                return _mpgCostRangeValue;
            }
            
            set
            {
                if (_mpgCostRangeValue != value)
                {
                    _mpgCostRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Co2EmbodiedRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue Co2EmbodiedRangeValue
        {
            get
            {
                return _co2EmbodiedRangeValue;
            }
            
            set
            {
                if (_co2EmbodiedRangeValue != value)
                {
                    _co2EmbodiedRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Co2SequesteredRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue Co2SequesteredRangeValue
        {
            get
            {
                return _co2SequesteredRangeValue;
            }
            
            set
            {
                if (_co2SequesteredRangeValue != value)
                {
                    _co2SequesteredRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("WeightRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue WeightRangeValue
        {
            get
            {
                return _weightRangeValue;
            }
            
            set
            {
                if (_weightRangeValue != value)
                {
                    _weightRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ARangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue ARangeValue
        {
            get
            {
                return _aRangeValue;
            }
            
            set
            {
                if (_aRangeValue != value)
                {
                    _aRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("BRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue BRangeValue
        {
            get
            {
                return _bRangeValue;
            }
            
            set
            {
                if (_bRangeValue != value)
                {
                    _bRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("CRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue CRangeValue
        {
            get
            {
                return _cRangeValue;
            }
            
            set
            {
                if (_cRangeValue != value)
                {
                    _cRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("DRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Include)]
        public RangeValue DRangeValue
        {
            get
            {
                return _dRangeValue;
            }
            
            set
            {
                if (_dRangeValue != value)
                {
                    _dRangeValue = value;
                    RaisePropertyChanged();
                }
            }
        }
        
        public string ToJson() 
        {
            return Newtonsoft.Json.JsonConvert.SerializeObject(this, new Newtonsoft.Json.JsonSerializerSettings() { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public static CalculationGroup FromJson(string data)
        {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<CalculationGroup>(data, new Newtonsoft.Json.JsonSerializerSettings() { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
    
        protected virtual void RaisePropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
    }
}

#pragma warning restore  1591
