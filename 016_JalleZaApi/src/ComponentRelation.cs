namespace JalleZa.Api {
    using System;
    using System.Collections.Generic;
    
    /// <summary>
    /// A relation used to override properties of existing components
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class ComponentRelation : System.ComponentModel.INotifyPropertyChanged {
        private int _id;
        private double _quantity;
        private string _expression;
        private string _overrideName;
        private string _overrideSpecification;
        private string _comment;
        private int _parentComponentId;
        private Component _parentComponent;
        private int _childComponentId;
        private Component _childComponent;
        private RangeValue _costRangeValue;
        private RangeValue _mpgCostRangeValue;
        private RangeValue _co2EmbodiedRangeValue;
        private RangeValue _co2SequesteredRangeValue;
        private RangeValue _weightRangeValue;
        private RangeValue _aRangeValue;
        private RangeValue _bRangeValue;
        private RangeValue _cRangeValue;
        private RangeValue _dRangeValue;
        private int _ordinal;
        
        [Newtonsoft.Json.JsonProperty("Id", Required=Newtonsoft.Json.Required.Always)]
        public int Id {
            get {
                return this._id;
            }
            set {
                if ((this._id != value)) {
                    this._id = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Quantity", Required=Newtonsoft.Json.Required.Always)]
        public double Quantity {
            get {
                return this._quantity;
            }
            set {
                if ((this._quantity != value)) {
                    this._quantity = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Expression", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Expression {
            get {
                return this._expression;
            }
            set {
                if ((this._expression != value)) {
                    this._expression = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("OverrideName", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OverrideName {
            get {
                return this._overrideName;
            }
            set {
                if ((this._overrideName != value)) {
                    this._overrideName = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("OverrideSpecification", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OverrideSpecification {
            get {
                return this._overrideSpecification;
            }
            set {
                if ((this._overrideSpecification != value)) {
                    this._overrideSpecification = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Comment", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Comment {
            get {
                return this._comment;
            }
            set {
                if ((this._comment != value)) {
                    this._comment = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ParentComponentId", Required=Newtonsoft.Json.Required.Always)]
        public int ParentComponentId {
            get {
                return this._parentComponentId;
            }
            set {
                if ((this._parentComponentId != value)) {
                    this._parentComponentId = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ParentComponent", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public Component ParentComponent {
            get {
                return this._parentComponent;
            }
            set {
                if (((object)this._parentComponent != (object)value)) {
                    this._parentComponent = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ChildComponentId", Required=Newtonsoft.Json.Required.Always)]
        public int ChildComponentId {
            get {
                return this._childComponentId;
            }
            set {
                if ((this._childComponentId != value)) {
                    this._childComponentId = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ChildComponent", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public Component ChildComponent {
            get {
                return this._childComponent;
            }
            set {
                if (((object)this._childComponent != (object)value)) {
                    this._childComponent = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("CostRangeValue", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue CostRangeValue {
            get {
                return this._costRangeValue;
            }
            set {
                if ((this._costRangeValue != value)) {
                    this._costRangeValue = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("MpgCostRangeValue", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue MpgCostRangeValue {
            get {
                return this._mpgCostRangeValue;
            }
            set {
                if ((this._mpgCostRangeValue != value)) {
                    this._mpgCostRangeValue = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Co2EmbodiedRangeValue", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue Co2EmbodiedRangeValue {
            get {
                return this._co2EmbodiedRangeValue;
            }
            set {
                if ((this._co2EmbodiedRangeValue != value)) {
                    this._co2EmbodiedRangeValue = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Co2SequesteredRangeValue", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue Co2SequesteredRangeValue {
            get {
                return this._co2SequesteredRangeValue;
            }
            set {
                if ((this._co2SequesteredRangeValue != value)) {
                    this._co2SequesteredRangeValue = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("WeightRangeValue", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue WeightRangeValue {
            get {
                return this._weightRangeValue;
            }
            set {
                if ((this._weightRangeValue != value)) {
                    this._weightRangeValue = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ARangeValue", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue ARangeValue {
            get {
                return this._aRangeValue;
            }
            set {
                if ((this._aRangeValue != value)) {
                    this._aRangeValue = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("BRangeValue", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue BRangeValue {
            get {
                return this._bRangeValue;
            }
            set {
                if ((this._bRangeValue != value)) {
                    this._bRangeValue = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("CRangeValue", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue CRangeValue {
            get {
                return this._cRangeValue;
            }
            set {
                if ((this._cRangeValue != value)) {
                    this._cRangeValue = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("DRangeValue", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue DRangeValue {
            get {
                return this._dRangeValue;
            }
            set {
                if ((this._dRangeValue != value)) {
                    this._dRangeValue = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Ordinal", Required=Newtonsoft.Json.Required.Always)]
        public int Ordinal {
            get {
                return this._ordinal;
            }
            set {
                if ((this._ordinal != value)) {
                    this._ordinal = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        public string ToJson() {
            return Newtonsoft.Json.JsonConvert.SerializeObject(this, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public static ComponentRelation FromJson(string data) {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<ComponentRelation>(data, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        protected virtual void RaisePropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null) {
            System.ComponentModel.PropertyChangedEventHandler handler = PropertyChanged;
            if ((handler != null)) {
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class RangeValue : System.ComponentModel.INotifyPropertyChanged {
        private double _min;
        private double _max;
        
        [Newtonsoft.Json.JsonProperty("Min", Required=Newtonsoft.Json.Required.Always)]
        public double Min {
            get {
                return this._min;
            }
            set {
                if ((this._min != value)) {
                    this._min = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Max", Required=Newtonsoft.Json.Required.Always)]
        public double Max {
            get {
                return this._max;
            }
            set {
                if ((this._max != value)) {
                    this._max = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        public string ToJson() {
            return Newtonsoft.Json.JsonConvert.SerializeObject(this, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public static RangeValue FromJson(string data) {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<RangeValue>(data, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected virtual void RaisePropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null) {
            System.ComponentModel.PropertyChangedEventHandler handler = PropertyChanged;
            if ((handler != null)) {
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }

        public RangeValue()
            {

            }

            public RangeValue(double min, double max)
            {
                Min = min;
                Max = max;
            }

            public RangeValue(RangeValue rangeValue)
            {
                Min = rangeValue.Min;
                Max = rangeValue.Max;
            }

            public static RangeValue FromBounds(IEnumerable<RangeValue> ranges)
            {
                RangeValue result = null;
                foreach (var range in ranges)
                {
                    if (range == null) continue;
                    if (result == null)
                    {
                        result = new RangeValue(range);
                    }
                    else
                    {
                        result.Min = Math.Min(range.Min, result.Min);
                        result.Max = Math.Max(range.Max, result.Max);
                    }
                }

                return result ?? new RangeValue();
            }

            public static RangeValue operator +(RangeValue rangeValueA, RangeValue rangeValueB)
            {
                return new RangeValue
                {
                    Min = rangeValueA.Min + rangeValueB.Min,
                    Max = rangeValueA.Max + rangeValueB.Max
                };
            }

            public static RangeValue operator -(RangeValue rangeValueA, RangeValue rangeValueB)
            {
                return new RangeValue
                {
                    Min = rangeValueA.Min - rangeValueB.Min,
                    Max = rangeValueA.Max - rangeValueB.Max
                };
            }

            public static RangeValue operator /(RangeValue rangeValueA, RangeValue rangeValueB)
            {
                return new RangeValue
                {
                    Min = rangeValueA.Min / rangeValueB.Min,
                    Max = rangeValueA.Max / rangeValueB.Max
                };
            }
            
            public static RangeValue operator *(RangeValue rangeValueA, RangeValue rangeValueB)
            {
                return new RangeValue
                {
                    Min = rangeValueA.Min * rangeValueB.Min,
                    Max = rangeValueA.Max * rangeValueB.Max
                };
            }

            public static RangeValue operator /(RangeValue rangeValueA, double num)
            {
                if (Math.Abs(num) < double.Epsilon)
                    return new RangeValue();
                return new RangeValue { Min = rangeValueA.Min / num, Max = rangeValueA.Max / num };
            }

            public static RangeValue operator /(double num, RangeValue rangeValueA)
            {
                return new RangeValue { Min = num / rangeValueA.Min, Max = num / rangeValueA.Max };
            }

            public static RangeValue operator *(RangeValue rangeValueA, double num)
            {
                if (rangeValueA == null) return null;
                return new RangeValue { Min = rangeValueA.Min * num, Max = rangeValueA.Max * num };
            }

            public static RangeValue operator *(double num, RangeValue rangeValueA)
            {
                return new RangeValue { Min = num * rangeValueA.Min, Max = num * rangeValueA.Max };
            }

            public static RangeValue operator +(RangeValue rangeValueA, double num)
            {
                return new RangeValue { Min = rangeValueA.Min + num , Max = rangeValueA.Max + num };
            }

            public static RangeValue operator +(double num, RangeValue rangeValueA)
            {
                return new RangeValue { Min = num + rangeValueA.Min, Max = num + rangeValueA.Max };
            }

            public static RangeValue operator -(RangeValue rangeValueA, double num)
            {
                return new RangeValue { Min = rangeValueA.Min - num, Max = rangeValueA.Max - num };
            }

            public static RangeValue operator -(double num, RangeValue rangeValueA)
            {
                return new RangeValue { Min = num - rangeValueA.Min, Max = num - rangeValueA.Max };
            }
        
            public static RangeValue operator ^(RangeValue rangeValueA, double num)
            {
                return new RangeValue { Min = Math.Pow(rangeValueA.Min, num), Max = Math.Pow(rangeValueA.Max, num) };
            }

            public RangeValue Round(int decimals = 0)
            {
                var d = Math.Pow(10, -decimals);
                var result = new RangeValue(this);
                result.Min = Math.Round(result.Min / d) * d;
                result.Max = Math.Round((result.Max / d)) * d;

                return result;
            }
        
        public RangeValue Ceil(int decimals = 0)
        {
            var d = Math.Pow(10, - decimals);
            var result = new RangeValue(this);
            result.Min = Math.Ceiling(result.Min / d) * d;
            result.Max = Math.Ceiling((result.Max / d)) * d;
            
            return result;
        }
        
        public RangeValue Floor(int decimals = 0)
        {
            var d = Math.Pow(10, - decimals);
            var result = new RangeValue(this);
            result.Min = Math.Floor(result.Min / d) * d;
            result.Max = Math.Floor((result.Max / d)) * d;
            
            return result;
        }

        public override string ToString()
        {
            var tmpLength = 2;
            var tmpValue = "0." + new string('#', tmpLength);
            if (Math.Abs(Min - Max) < 0.01)
                return Min.ToString(tmpValue);
            return Min.ToString(tmpValue) + " - " + Max.ToString(tmpValue);
        }
        
        public static RangeValue Sum(IEnumerable<RangeValue> rangeValues)
        {
            RangeValue result = null;
            foreach (var rangeValue in rangeValues)
            {
                if (rangeValue == null) continue;
                if (result == null)
                {
                    result = new RangeValue(rangeValue);
                    continue;
                }

                result += rangeValue;
            }

            return result ?? new RangeValue();
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class ComponentAttachment : System.ComponentModel.INotifyPropertyChanged {
        private int _id;
        private Component _component;
        private int _componentId;
        private System.DateTime _uploadDate;
        private string _sourceUrl;
        private string _comment;
        private string _originalFileName;
        private ComponentAttachmentType _componentAttachmentType;
        private long _fileSize;
        private bool _isMainImage;
        private string _mimeType;
        
        [Newtonsoft.Json.JsonProperty("Id", Required=Newtonsoft.Json.Required.Always)]
        public int Id {
            get {
                return this._id;
            }
            set {
                if ((this._id != value)) {
                    this._id = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Component", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public Component Component {
            get {
                return this._component;
            }
            set {
                if (((object)this._component != (object)value)) {
                    this._component = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ComponentId", Required=Newtonsoft.Json.Required.Always)]
        public int ComponentId {
            get {
                return this._componentId;
            }
            set {
                if ((this._componentId != value)) {
                    this._componentId = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("UploadDate", Required=Newtonsoft.Json.Required.Always)]
        [System.ComponentModel.DataAnnotations.Required(AllowEmptyStrings=true)]
        public System.DateTime UploadDate {
            get {
                return this._uploadDate;
            }
            set {
                if ((this._uploadDate != value)) {
                    this._uploadDate = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("SourceUrl", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SourceUrl {
            get {
                return this._sourceUrl;
            }
            set {
                if ((this._sourceUrl != value)) {
                    this._sourceUrl = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("Comment", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Comment {
            get {
                return this._comment;
            }
            set {
                if ((this._comment != value)) {
                    this._comment = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("OriginalFileName", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OriginalFileName {
            get {
                return this._originalFileName;
            }
            set {
                if ((this._originalFileName != value)) {
                    this._originalFileName = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("ComponentAttachmentType", Required=Newtonsoft.Json.Required.Always)]
        public ComponentAttachmentType ComponentAttachmentType {
            get {
                return this._componentAttachmentType;
            }
            set {
                if ((this._componentAttachmentType != value)) {
                    this._componentAttachmentType = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("FileSize", Required=Newtonsoft.Json.Required.Always)]
        public long FileSize {
            get {
                return this._fileSize;
            }
            set {
                if ((this._fileSize != value)) {
                    this._fileSize = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("IsMainImage", Required=Newtonsoft.Json.Required.Always)]
        public bool IsMainImage {
            get {
                return this._isMainImage;
            }
            set {
                if ((this._isMainImage != value)) {
                    this._isMainImage = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        [Newtonsoft.Json.JsonProperty("MimeType", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public string MimeType {
            get {
                return this._mimeType;
            }
            set {
                if ((this._mimeType != value)) {
                    this._mimeType = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        public string ToJson() {
            return Newtonsoft.Json.JsonConvert.SerializeObject(this, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public static ComponentAttachment FromJson(string data) {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<ComponentAttachment>(data, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected virtual void RaisePropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null) {
            System.ComponentModel.PropertyChangedEventHandler handler = PropertyChanged;
            if ((handler != null)) {
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class ComponentUsage : System.ComponentModel.INotifyPropertyChanged {
        private int _childComponentId;
        private Component _childComponent;
        private int _parentComponentId;
        private Component _parentComponent;
        private int _level;

        /// <summary>
        /// Id of the queried child
        /// </summary>
        [Newtonsoft.Json.JsonProperty("ChildComponentId", Required=Newtonsoft.Json.Required.Always)]
        public int ChildComponentId {
            get {
                return this._childComponentId;
            }
            set {
                if ((this._childComponentId != value)) {
                    this._childComponentId = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        /// <summary>
        /// Child component queried
        /// </summary>
        [Newtonsoft.Json.JsonProperty("ChildComponent", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public Component ChildComponent {
            get {
                return this._childComponent;
            }
            set {
                if (((object)this._childComponent != (object)value)) {
                    this._childComponent = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        /// <summary>
        /// Id of parent component using the child
        /// </summary>
        [Newtonsoft.Json.JsonProperty("ParentComponentId", Required=Newtonsoft.Json.Required.Always)]
        public int ParentComponentId {
            get {
                return this._parentComponentId;
            }
            set {
                if ((this._parentComponentId != value)) {
                    this._parentComponentId = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        /// <summary>
        /// Parent component using the child
        /// </summary>
        [Newtonsoft.Json.JsonProperty("ParentComponent", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public Component ParentComponent {
            get {
                return this._parentComponent;
            }
            set {
                if (((object)this._parentComponent != (object)value)) {
                    this._parentComponent = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        /// <summary>
        /// Level of use (Direct Child=0, Grand Child=1, etc.)
        /// </summary>
        [Newtonsoft.Json.JsonProperty("Level", Required=Newtonsoft.Json.Required.Always)]
        public int Level {
            get {
                return this._level;
            }
            set {
                if ((this._level != value)) {
                    this._level = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        public string ToJson() {
            return Newtonsoft.Json.JsonConvert.SerializeObject(this, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public static ComponentUsage FromJson(string data) {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<ComponentUsage>(data, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected virtual void RaisePropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null) {
            System.ComponentModel.PropertyChangedEventHandler handler = PropertyChanged;
            if ((handler != null)) {
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class Inventory : System.ComponentModel.INotifyPropertyChanged {
        private int _id;
        private System.Nullable<int> _projectId;
        private System.Nullable<int> _folderId;
        private string _name;
        private System.Collections.ObjectModel.ObservableCollection<InventoryGroup> _groups;

        [Newtonsoft.Json.JsonProperty("Id", Required=Newtonsoft.Json.Required.Always)]
        public int Id {
            get {
                return this._id;
            }
            set {
                if ((this._id != value)) {
                    this._id = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        /// <summary>
        /// Project id associated to the inventory (optional)
        /// </summary>
        [Newtonsoft.Json.JsonProperty("ProjectId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Nullable<int> ProjectId {
            get {
                return this._projectId;
            }
            set {
                if ((this._projectId != value)) {
                    this._projectId = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        /// <summary>
        /// Id of the folder the inventory should be attached to
        /// </summary>
        [Newtonsoft.Json.JsonProperty("FolderId", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Nullable<int> FolderId {
            get {
                return this._folderId;
            }
            set {
                if ((this._folderId != value)) {
                    this._folderId = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        /// <summary>
        /// Name of the inventory
        /// </summary>
        [Newtonsoft.Json.JsonProperty("Name", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Name {
            get {
                return this._name;
            }
            set {
                if ((this._name != value)) {
                    this._name = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        /// <summary>
        /// Inventory groups in the inventory
        /// </summary>
        [Newtonsoft.Json.JsonProperty("Groups", Required=Newtonsoft.Json.Required.Default, NullValueHandling=Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Collections.ObjectModel.ObservableCollection<InventoryGroup> Groups {
            get {
                return this._groups;
            }
            set {
                if ((this._groups != value)) {
                    this._groups = value;
                    this.RaisePropertyChanged();
                }
            }
        }
        
        public string ToJson() {
            return Newtonsoft.Json.JsonConvert.SerializeObject(this, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public static Inventory FromJson(string data) {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<Inventory>(data, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected virtual void RaisePropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null) {
            System.ComponentModel.PropertyChangedEventHandler handler = PropertyChanged;
            if ((handler != null)) {
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
