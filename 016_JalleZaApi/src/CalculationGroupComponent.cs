/*
 * Holds one component entry of a calculation group as a JSON-mapped data object whose properties
 * tell listeners when they change. Each setter stores a new value only if it differs from the
 * current one, then calls RaisePropertyChanged with the property's name, which fires the
 * PropertyChanged event. ToJson and FromJson turn the whole object graph into JSON and back with
 * Newtonsoft.Json, keeping shared instances through $id and $ref markers. The id keys and the
 * navigation objects sit side by side, and no code ties them together.
 */
namespace JalleZa.Api
{
    using Newtonsoft = global::Newtonsoft;

    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v13.0.0.0))")]
    public class CalculationGroupComponent : System.ComponentModel.INotifyPropertyChanged
    {
        /// <summary>
        /// Code outside the properties never touches these backing fields, and assigning one
        /// directly would skip the change event.
        /// </summary>
        private int _id;
        private string _expression;
        private double _quantity;
        private string _overrideName;
        private string _comment;
        /// <summary>
        /// Each id and the navigation object beside it are separate. Setting CalculationGroupId
        /// leaves _calculationGroup as it was, and the reverse is also true, so a caller that
        /// changes one must keep the other in step.
        /// </summary>
        private int _calculationGroupId;
        private CalculationGroup _calculationGroup;
        private int _componentId;
        private Component _component;
        private int _ordinal;
        private bool _suppressed;
        private RangeValue _costRangeValue;
        private RangeValue _mpgCostRangeValue;
        private RangeValue _co2EmbodiedRangeValue;
        private RangeValue _co2SequesteredRangeValue;
        private RangeValue _weightRangeValue;
        private RangeValue _aRangeValue;
        private RangeValue _bRangeValue;
        private RangeValue _cRangeValue;
        private RangeValue _dRangeValue;

        /// <summary>
        /// Required.Always makes deserialization throw a JsonSerializationException when the JSON
        /// has no Id or gives it as null. Without this, a missing key would silently become an id
        /// of 0, the int default.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("Id", Required = Newtonsoft.Json.Required.Always)]
        public int Id
        {
            get { return _id; }
            set 
            {
                // Because of this equality guard, assigning the current value again raises no
                // event, so handlers only ever see real changes.
                if (_id != value)
                {
                    _id = value;
                    RaisePropertyChanged("Id");
                }
            }
        }

        /// <summary>
        /// With NullValueHandling.Ignore, a null Expression is left out of the written JSON. An
        /// explicit null in the input is skipped rather than assigned, so the field keeps whatever
        /// it held before.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("Expression", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Expression
        {
            get { return _expression; }
            set 
            {
                if (_expression != value)
                {
                    _expression = value;
                    RaisePropertyChanged("Expression");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("Quantity", Required = Newtonsoft.Json.Required.Always)]
        public double Quantity
        {
            get { return _quantity; }
            set 
            {
                // Quantity is a double compared with !=, and NaN never equals itself. If the field
                // already holds NaN, assigning NaN again still stores it and raises the event
                // every time.
                if (_quantity != value)
                {
                    _quantity = value;
                    RaisePropertyChanged("Quantity");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("OverrideName", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string OverrideName
        {
            get { return _overrideName; }
            set 
            {
                if (_overrideName != value)
                {
                    _overrideName = value;
                    RaisePropertyChanged("OverrideName");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("Comment", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Comment
        {
            get { return _comment; }
            set 
            {
                // For strings, != compares content, so assigning an equal string built elsewhere
                // counts as no change and raises no event.
                if (_comment != value)
                {
                    _comment = value;
                    RaisePropertyChanged("Comment");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("CalculationGroupId", Required = Newtonsoft.Json.Required.Always)]
        public int CalculationGroupId
        {
            get { return _calculationGroupId; }
            set 
            {
                if (_calculationGroupId != value)
                {
                    _calculationGroupId = value;
                    RaisePropertyChanged("CalculationGroupId");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("CalculationGroup", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public CalculationGroup CalculationGroup
        {
            get { return _calculationGroup; }
            set 
            {
                // The guard uses the != operator of CalculationGroup. Whether a distinct but equal
                // instance counts as a change therefore depends on how that type defines equality.
                if (_calculationGroup != value)
                {
                    _calculationGroup = value;
                    RaisePropertyChanged("CalculationGroup");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("ComponentId", Required = Newtonsoft.Json.Required.Always)]
        public int ComponentId
        {
            get { return _componentId; }
            set 
            {
                if (_componentId != value)
                {
                    _componentId = value;
                    RaisePropertyChanged("ComponentId");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("Component", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public Component Component
        {
            get { return _component; }
            set 
            {
                if (_component != value)
                {
                    _component = value;
                    RaisePropertyChanged("Component");
                }
            }
        }

        /// <summary>
        /// Ordinal and Suppressed are required in JSON like the other value-typed keys. This class
        /// only stores and announces them and does not sort or filter by them.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("Ordinal", Required = Newtonsoft.Json.Required.Always)]
        public int Ordinal
        {
            get { return _ordinal; }
            set 
            {
                if (_ordinal != value)
                {
                    _ordinal = value;
                    RaisePropertyChanged("Ordinal");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("Suppressed", Required = Newtonsoft.Json.Required.Always)]
        public bool Suppressed
        {
            get { return _suppressed; }
            set 
            {
                if (_suppressed != value)
                {
                    _suppressed = value;
                    RaisePropertyChanged("Suppressed");
                }
            }
        }

        /// <summary>
        /// The cost, CO2, weight and lettered range values all follow the same optional pattern. A
        /// key that is absent or null in the JSON leaves the property null, so readers must check
        /// for null before using one.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("CostRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue CostRangeValue
        {
            get { return _costRangeValue; }
            set 
            {
                if (_costRangeValue != value)
                {
                    _costRangeValue = value;
                    RaisePropertyChanged("CostRangeValue");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("MpgCostRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue MpgCostRangeValue
        {
            get { return _mpgCostRangeValue; }
            set 
            {
                if (_mpgCostRangeValue != value)
                {
                    _mpgCostRangeValue = value;
                    RaisePropertyChanged("MpgCostRangeValue");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("Co2EmbodiedRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue Co2EmbodiedRangeValue
        {
            get { return _co2EmbodiedRangeValue; }
            set 
            {
                if (_co2EmbodiedRangeValue != value)
                {
                    _co2EmbodiedRangeValue = value;
                    RaisePropertyChanged("Co2EmbodiedRangeValue");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("Co2SequesteredRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue Co2SequesteredRangeValue
        {
            get { return _co2SequesteredRangeValue; }
            set 
            {
                if (_co2SequesteredRangeValue != value)
                {
                    _co2SequesteredRangeValue = value;
                    RaisePropertyChanged("Co2SequesteredRangeValue");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("WeightRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue WeightRangeValue
        {
            get { return _weightRangeValue; }
            set 
            {
                if (_weightRangeValue != value)
                {
                    _weightRangeValue = value;
                    RaisePropertyChanged("WeightRangeValue");
                }
            }
        }

        /// <summary>
        /// The four lettered range values carry no code beyond storage and notification, so any
        /// meaning they hold lives with their callers.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("ARangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue ARangeValue
        {
            get { return _aRangeValue; }
            set 
            {
                if (_aRangeValue != value)
                {
                    _aRangeValue = value;
                    RaisePropertyChanged("ARangeValue");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("BRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue BRangeValue
        {
            get { return _bRangeValue; }
            set 
            {
                if (_bRangeValue != value)
                {
                    _bRangeValue = value;
                    RaisePropertyChanged("BRangeValue");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("CRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue CRangeValue
        {
            get { return _cRangeValue; }
            set 
            {
                if (_cRangeValue != value)
                {
                    _cRangeValue = value;
                    RaisePropertyChanged("CRangeValue");
                }
            }
        }

        [Newtonsoft.Json.JsonProperty("DRangeValue", Required = Newtonsoft.Json.Required.Default, NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public RangeValue DRangeValue
        {
            get { return _dRangeValue; }
            set 
            {
                if (_dRangeValue != value)
                {
                    _dRangeValue = value;
                    RaisePropertyChanged("DRangeValue");
                }
            }
        }

        /// <summary>
        /// PreserveReferencesHandling.All writes an $id on every object and replaces any repeat of
        /// the same instance with a $ref. If CalculationGroup or Component leads back to this
        /// object, the graph is written without looping. The output carries these metadata
        /// properties, so whatever reads it must understand them.
        /// </summary>
        public string ToJson() {
            return Newtonsoft.Json.JsonConvert.SerializeObject(this, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }
        
        /// <summary>
        /// The same setting is used here so the $id and $ref markers written by ToJson resolve back
        /// to shared instances. Values are assigned through the setters, but events raised while
        /// the new object is filled have no subscribers yet. Passing the JSON literal null returns
        /// null instead of an object.
        /// </summary>
        public static CalculationGroupComponent FromJson(string data) {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<CalculationGroupComponent>(data, new Newtonsoft.Json.JsonSerializerSettings { PreserveReferencesHandling = Newtonsoft.Json.PreserveReferencesHandling.All });
        }

        /// <summary>
        /// Handlers receive this object as sender and the property name as a string, which matches
        /// the JSON name for every property here.
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Since this method is protected virtual, a subclass can override it to intercept or add
        /// to notifications. CallerMemberName would supply the calling member's name if the
        /// argument were left out, though every setter here passes its name explicitly.
        /// </summary>
        protected virtual void RaisePropertyChanged([global::System.Runtime.CompilerServices.CallerMemberName] string propertyName = null) {
            // Copying the delegate to a local first means a handler removed on another thread
            // between the null check and the call cannot cause a NullReferenceException.
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
    }
}
