namespace Ixtelix.TextTranslation.Component {
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.ComponentModel;
    using System.Windows.Forms;

    ///	<summary>
    ///	Designer class for TxtLabelProvider.
    ///	</summary>
    [ProvideProperty("TxtLabel1", typeof(Control))]
    [ProvideProperty("TxtLabelDefault1", typeof(Control))]
    [ProvideProperty("TxtLabel2", typeof(ToolStripItem))]
    [ProvideProperty("TxtLabelDefault2", typeof(ToolStripItem))]
    [ProvideProperty("TxtLabel3", typeof(DataGridViewColumn))]
    [ProvideProperty("TxtLabelDefault3", typeof(DataGridViewColumn))]
    public class TxtLabelProvider : Component, IExtenderProvider, ISupportInitialize {

        //コンポーネント デザイナー変数
        private System.ComponentModel.Container components;

        private System.Collections.Hashtable controls;
        private System.Collections.Hashtable txtLabels;
        private System.Collections.Hashtable defaultValues;
        private int _productNumber;

        private string _fileNameSuffix;

        private bool noRaiseTextChangedEvent = false;

        private bool initializing = false;

        public TxtLabelProvider() {
            InitializeComponent();
            controls = new System.Collections.Hashtable();
            txtLabels = new System.Collections.Hashtable();
            defaultValues = new System.Collections.Hashtable();
            _fileNameSuffix = "";
        }

        [System.ComponentModel.Browsable(true), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue(0)]
        public int ProductNumber {
            get {
                return _productNumber;
            }
            set {
                if (_productNumber != value) {
                    _productNumber = value;
                    GetLabelsMessages.ProductNumber = value;
                }
            }
        }

        [System.ComponentModel.Browsable(true), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("")]
        public string FileNameSuffix {
            get {
                return _fileNameSuffix;
            }

            set {
                if (Operators.CompareString(_fileNameSuffix, value, false) != 0) {
                    _fileNameSuffix = value;
                    GetLabelsMessages.FileNameSuffix = value;
                }
            }
        }

        /// <summary>
        /// このコントロールがこの拡張プロパティを表示するかどうかを決定します。 
        /// </summary>
        /// <returns>このコントロールがこの拡張プロパティを表示する場合は true。それ以外の場合は False。</returns>
        public bool CanExtend(object target) {
            if (target is TxtLabelProvider) {
                return false;
            } else if (target is Control && (target is Label | target is CheckBox | target is RadioButton | target is Button | target is Form |
                target is TabPage | target is LinkLabel | target is GroupBox)) {
                return true;
            //ToolStripButton、ToolStripLabel、ToolStripSplitButton、ToolStripMenuItem
            } else if (target is ToolStripItem && (target is ToolStripButton | target is ToolStripLabel | target is ToolStripSplitButton | target is ToolStripMenuItem)) {
                return true;
            } else if (target is DataGridViewColumn) {
                return true;
            } else {
                return false;
            }
        }

        [Browsable(true), DefaultTxtLabelKeyAttribute]
        public TxtLabelKey GetTxtLabel1(Control ctrl) {
            object value = this.txtLabels[ctrl];
            if (value is null) {
                return default(TxtLabelKey);
            } else {
                return (TxtLabelKey)value;
            }
        }

        [System.ComponentModel.DefaultValue("")]
        public string GetTxtLabelDefault1(Control ctrl) {
            return Conversions.ToString(this.defaultValues[ctrl]);
        }

        public void SetTxtLabel1(Control ctrl, TxtLabelKey value) {
            if (value.IsEmpty) {
                this.txtLabels.Remove(ctrl);
                if (this.defaultValues[ctrl] != null) {
                    ctrl.Text = Convert.ToString(this.defaultValues[ctrl]);
                }
                this.defaultValues.Remove(ctrl);
                ctrl.TextChanged -= this.OnTextChanged;
            } else {
                controls[ctrl] = ctrl;
                this.txtLabels[ctrl] = value;
                if (!this.defaultValues.ContainsKey(ctrl)) {
                    this.defaultValues[ctrl] = ctrl.Text;
                }
                this.SetTranslationText<Control>(ctrl);

                //テキストが変更されたときに書き換えるイベントを登録
                ctrl.TextChanged -= this.OnTextChanged;
                ctrl.TextChanged += this.OnTextChanged;
            }
        }

        [Browsable(true), DefaultTxtLabelKeyAttribute]
        public TxtLabelKey GetTxtLabel2(ToolStripItem ctrl) {
            object value = this.txtLabels[ctrl];
            if (value is null) {
                return default(TxtLabelKey);
            }
            return (TxtLabelKey)value;
        }

        [System.ComponentModel.DefaultValue("")]
        public string GetTxtLabelDefault2(ToolStripItem ctrl) {
            return Conversions.ToString(this.defaultValues[ctrl]);
        }

        public void SetTxtLabel2(ToolStripItem ctrl, TxtLabelKey value) {
            if (value.IsEmpty) {
                this.txtLabels.Remove(ctrl);
                if (this.defaultValues[ctrl] != null) {
                    ctrl.Text = System.Convert.ToString(this.defaultValues[ctrl]);
                }
                this.defaultValues.Remove(ctrl);
                ctrl.TextChanged -= this.OnTextChanged;
            } else {
                controls[ctrl] = ctrl;
                this.txtLabels[ctrl] = value;
                if (!this.defaultValues.ContainsKey(ctrl)) {
                    this.defaultValues[ctrl] = ctrl.Text;
                }
                this.SetTranslationText<ToolStripItem>(ctrl);

                //テキストが変更されたときに書き換えるイベントを登録
                ctrl.TextChanged -= this.OnTextChanged;
                ctrl.TextChanged += this.OnTextChanged;
            }
        }

        [Browsable(true), DefaultTxtLabelKeyAttribute]
        public TxtLabelKey GetTxtLabel3(DataGridViewColumn ctrl) {
            object value = this.txtLabels[ctrl];
            if (value is null) {
                return default(TxtLabelKey);
            }
            return (TxtLabelKey)value;
        }

        [System.ComponentModel.DefaultValue("")]
        public string GetTxtLabelDefault3(DataGridViewColumn ctrl) {
            return Conversions.ToString(this.defaultValues[ctrl]);
        }

        public void SetTxtLabel3(DataGridViewColumn ctrl, TxtLabelKey value) {
            if (value.IsEmpty) {
                this.txtLabels.Remove(ctrl);
                if (this.defaultValues[ctrl] != null) {
                    ctrl.HeaderText = System.Convert.ToString(this.defaultValues[ctrl]);
                }
                this.defaultValues.Remove(ctrl);
            } else {
                controls[ctrl] = ctrl;
                this.txtLabels[ctrl] = value;
                if (!this.defaultValues.ContainsKey(ctrl)) {
                    this.defaultValues[ctrl] = ctrl.HeaderText;
                }
                this.SetTranslationText<DataGridViewColumn>(ctrl);
            }
        }

        /// <summary>コントロールのラベルテキストへ設定します</summary>
        /// <exception cref="ArgumentNullException"></exception>
        private void SetTranslationText<T>(T obj) {
            if (this.initializing) { return; }

            if (obj is null) { throw new ArgumentNullException(nameof(obj)); }

            //プロパティのText割り当てでTextChangedイベントが発生し、再度このメソッドが呼び出されるため、フラグで制御する
            this.noRaiseTextChangedEvent = true;

            string labelText = this.GetTranslationText<T>(obj);
            if (!string.IsNullOrWhiteSpace(labelText)) {
                if (obj is Control) {
                    (obj as Control).Text = labelText;
                }
                if (obj is ToolStripItem) {
                    (obj as ToolStripItem).Text = labelText;
                }
                if (obj is DataGridViewColumn) {
                    (obj as DataGridViewColumn).HeaderText = labelText;
                }
            }

            this.noRaiseTextChangedEvent = false;
        }

        /// <summary>翻訳テキストを取得する</summary>
        /// <exception cref="ArgumentNullException"></exception>
        private string GetTranslationText<T>(T obj) {
            if (obj is null) { throw new ArgumentNullException(nameof(obj)); }

            if (this.txtLabels[obj] is null) {
                return "";
            } else {
                TxtLabelKey key = (TxtLabelKey)this.txtLabels[obj];

                if (key.IsEmpty) {
                    return "";
                }

                if (GetLabelsMessages.ProductNumber != this._productNumber) {
                    GetLabelsMessages.ProductNumber = this._productNumber;
                }

                if (Operators.CompareString(GetLabelsMessages.FileNameSuffix, this._fileNameSuffix, false) != 0) {
                    GetLabelsMessages.FileNameSuffix = this._fileNameSuffix;
                }

                //文言ダイアログに渡すデフォルトテキスト
                string dislplayDefaultText = Conversions.ToString(this.defaultValues[obj]);

                return GetLabelsMessages.GetLabel(key.RecordNumber, key.Index, dislplayDefaultText, this.DesignMode);
            }
        }

        /// <summary>テキストが変更されたときに書き換えるイベント</summary>
        private void OnTextChanged(object sender, System.EventArgs e) {
            if (this.initializing) { return; }
            if (this.noRaiseTextChangedEvent) { return; }

            if (sender is Control) {
                Control ctrl = (Control)sender;
                if (this.defaultValues[ctrl] != null) {
                    this.defaultValues[ctrl] = ctrl.Text;
                    this.SetTranslationText<Control>(ctrl);
                }
            }
            if (sender is ToolStripItem) {
                ToolStripItem ctrl = (ToolStripItem)sender;
                if (this.defaultValues[ctrl] != null) {
                    this.defaultValues[ctrl] = ctrl.Text;
                    this.SetTranslationText<ToolStripItem>(ctrl);
                }
            }
            if (sender is DataGridViewColumn) {
                DataGridViewColumn ctrl = (DataGridViewColumn)sender;
                if (this.defaultValues[ctrl] != null) {
                    this.defaultValues[ctrl] = ctrl.HeaderText;
                    this.SetTranslationText<DataGridViewColumn>(ctrl);
                }
            }
        }

        /// <summary>
        /// 使用されているすべてのリソースをクリーンアップします。
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
        }

        public void BeginInit() {
            this.initializing = true;
        }

        /// <summary>テキストプロパティ割当完了時、テキストを置き換える</summary>
        public void EndInit() {
            this.initializing = false;

            //登録済みのコントロールの文字列を置き換える
            foreach (System.Collections.DictionaryEntry item in this.controls) {

                object value = item.Value;
                if (value is Control) {
                    this.SetTranslationText<Control>((Control)item.Value);
                }
                if (value is ToolStripItem) {
                    this.SetTranslationText<ToolStripItem>((ToolStripItem)item.Value);
                }
                if (value is DataGridViewColumn) {
                    this.SetTranslationText<DataGridViewColumn>((DataGridViewColumn)item.Value);
                }

            }
        }
    }
}
