using System;
using Aras.Diagnostics;
using Aras.Client.Controls.ItemsGrid;
using Aras.IOM;
using Aras.Client.Controls.Experimental.ItemContextMenu;
using Aras.Client.Controls.Experimental;
using System.Collections;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Data;
using System.Reflection;
using System.Globalization;

namespace Aras.Client.Controls.error_list
{
	internal class errorListPanelMngr : System.Windows.Forms.UserControl
	{
        #region constants
        private const int _min_y = 30;
        private const int _parentPanelTop_offset = 70;
        private const string imgPath = "icons//";
        #endregion

        #region Events

        private void mouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            if (Capture)
            {
                int newHeight = Height - e.Y;
                if (newHeight < _min_y || newHeight > Parent.Height - _parentPanelTop_offset)
                    return;
                Height = newHeight;
            }
            else
                 if (e.Y == 0 || e.Y > _capture_line_y)
                    Cursor = System.Windows.Forms.Cursors.Arrow;
                else
                    Cursor = System.Windows.Forms.Cursors.HSplit;
        }

        private void mouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            Cursor = System.Windows.Forms.Cursors.Arrow;
        }

        private void button_show_hide_error_list_Click_1(object sender, System.EventArgs e)
        {
            if (Height > _min_y)
            {
                _show_y = Height;
                Height = _min_y;
            }
            else
                Height = _show_y;
        }

        #endregion

        public void LoadXML(string xml)
        {
            byte[] array = System.Text.Encoding.UTF8.GetBytes(xml);

            XmlSerializer serializer;
            using (System.IO.MemoryStream memoryStream = new System.IO.MemoryStream(array))
            using (XmlReader reader = XmlReader.Create(memoryStream, new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null }))
            {

                serializer = new XmlSerializer(typeof(Result));

                _result = (Result)serializer.Deserialize(reader);
            }

            _error_list_flat.Clear();

            {
                DataSet ds = _error_list_flat;
                {
			        DataTable tbl = ds.Tables["error_flat"];
                    foreach (object item in _result.Items ?? new object[0])
                    {
                        ResultType rt = item as ResultType;
                        if (rt == null)
                            continue;

                        if (rt.error != null)
                        {
                            foreach (error err in rt.error)
                            {
                                DataRow newRow = tbl.NewRow();
                                newRow["type"] = rt.name;
                                newRow["code"] = err.code;
                                newRow["expected"] = err.expected;
                                newRow["current"] = err.current;
                                tbl.Rows.Add(newRow);
                            }
                        }

                        if (rt.property != null)
                        {
                            foreach (ResultTypeProperty prop in rt.property)
                            {
                                if (prop.error == null)
                                    continue;
                                foreach (error err in prop.error)
                                {
                                    DataRow newRow = tbl.NewRow();
                                    newRow["type"] = rt.name;
                                    newRow["property"] = prop.name;
                                    newRow["code"] = err.code;
                                    newRow["expected"] = err.expected;
                                    newRow["current"] = err.current;
                                    tbl.Rows.Add(newRow);
                                }
                            }
                        }


                    }
                }
            }
        }


        public void Clear()
        {
            _error_list_flat.error_flat.Clear();
        }




        private void dataGridView_error_list_CellDoubleClick(object sender, System.Windows.Forms.DataGridViewCellEventArgs e)
        {
            if (e.RowIndex < 0)
                return;
            WscEditor.ErrorLookup.Lookup(
                (string)dataGridView_error_list.Rows[e.RowIndex].Cells[0].Value,
                dataGridView_error_list.Rows[e.RowIndex].Cells[1].Value as string);
        }

        public error_list_flat ErrorList
        {
            get { return _error_list_flat; }
        }

        public ErrorCode[] GetPropertyErrors(string typeName, string propName)
        {
            ArrayList errors = new ArrayList(0);
            foreach (error_list_flat.error_flatRow element in _error_list_flat.error_flat.Rows)
            {
                string prop = null;
                try
                {
                    prop = element.property;
                }
                catch (StrongTypingException)
                {
                    continue;
                }

                if (element.type == typeName && prop != null && element.property == propName)
                {
                    errors.Add((ErrorCode)Convert.ToInt32(element.code, CultureInfo.InvariantCulture));
                }
            }
            return (ErrorCode[])errors.ToArray(typeof(ErrorCode));
        }

        public ErrorCode[] GetTypeErrors(string typeName)
        {
            ArrayList errors = new ArrayList(0);
            foreach (error_list_flat.error_flatRow element in _error_list_flat.error_flat.Rows)
            {
                if (element.type == typeName)
                {
                    errors.Add((ErrorCode)Convert.ToInt32(element.code, CultureInfo.InvariantCulture));
                }
            }
            return (ErrorCode[])errors.ToArray(typeof(ErrorCode));
        }

        private void button_load_error_list_Click(object sender, System.EventArgs e)
        {
            LoadXML("");
        }



        private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            this.codeDataGridViewTextBoxColumn = new errorListPanelMngr.StatusColumn();
            this.dataGridView_error_list = new System.Windows.Forms.DataGridView();
            this.typeDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.propertyDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.expectedDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.currentDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.errorflatBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this._error_list_flat = new Aras.Client.Controls.error_list.error_list_flat();
            this.panel1 = new System.Windows.Forms.Panel();
            this.button_load_error_list = new System.Windows.Forms.Button();
            this.button_show_hide_error_list = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView_error_list)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.errorflatBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this._error_list_flat)).BeginInit();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // codeDataGridViewTextBoxColumn
            // 
            this.codeDataGridViewTextBoxColumn.DataPropertyName = "code";
            this.codeDataGridViewTextBoxColumn.DefaultStatus = Aras.Client.Controls.error_list.ErrorCode.NotExists;
            this.codeDataGridViewTextBoxColumn.HeaderText = WSCEditorResourseManager.GetString("code");
            this.codeDataGridViewTextBoxColumn.Name = "codeDataGridViewTextBoxColumn";
            this.codeDataGridViewTextBoxColumn.ReadOnly = true;
            this.codeDataGridViewTextBoxColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            // 
            // dataGridView_error_list
            // 
            this.dataGridView_error_list.AllowUserToAddRows = false;
            this.dataGridView_error_list.AllowUserToDeleteRows = false;
            this.dataGridView_error_list.AllowUserToResizeRows = false;
            this.dataGridView_error_list.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dataGridView_error_list.AutoGenerateColumns = false;
            this.dataGridView_error_list.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridView_error_list.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.typeDataGridViewTextBoxColumn,
            this.propertyDataGridViewTextBoxColumn,
            this.codeDataGridViewTextBoxColumn,
            this.expectedDataGridViewTextBoxColumn,
            this.currentDataGridViewTextBoxColumn});
            this.dataGridView_error_list.DataSource = this.errorflatBindingSource;
            this.dataGridView_error_list.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.dataGridView_error_list.Location = new System.Drawing.Point(7, 40);
            this.dataGridView_error_list.MultiSelect = false;
            this.dataGridView_error_list.Name = "dataGridView_error_list";
            this.dataGridView_error_list.ReadOnly = true;
            this.dataGridView_error_list.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dataGridView_error_list.Size = new System.Drawing.Size(545, 279);
            this.dataGridView_error_list.TabIndex = 7;
            this.dataGridView_error_list.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dataGridView_error_list_CellDoubleClick);
            // 
            // typeDataGridViewTextBoxColumn
            // 
            this.typeDataGridViewTextBoxColumn.DataPropertyName = "type";
            this.typeDataGridViewTextBoxColumn.HeaderText = WSCEditorResourseManager.GetString("type");
            this.typeDataGridViewTextBoxColumn.Name = "typeDataGridViewTextBoxColumn";
            this.typeDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // propertyDataGridViewTextBoxColumn
            // 
            this.propertyDataGridViewTextBoxColumn.DataPropertyName = "property";
            this.propertyDataGridViewTextBoxColumn.HeaderText = WSCEditorResourseManager.GetString("property");
            this.propertyDataGridViewTextBoxColumn.Name = "propertyDataGridViewTextBoxColumn";
            this.propertyDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // expectedDataGridViewTextBoxColumn
            // 
            this.expectedDataGridViewTextBoxColumn.DataPropertyName = "expected";
            this.expectedDataGridViewTextBoxColumn.HeaderText = WSCEditorResourseManager.GetString("expected");
            this.expectedDataGridViewTextBoxColumn.Name = "expectedDataGridViewTextBoxColumn";
            this.expectedDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // currentDataGridViewTextBoxColumn
            // 
            this.currentDataGridViewTextBoxColumn.DataPropertyName = "current";
            this.currentDataGridViewTextBoxColumn.HeaderText = WSCEditorResourseManager.GetString("current");
            this.currentDataGridViewTextBoxColumn.Name = "currentDataGridViewTextBoxColumn";
            this.currentDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // errorflatBindingSource
            // 
            this.errorflatBindingSource.DataMember = "error_flat";
            this.errorflatBindingSource.DataSource = this._error_list_flat;
            // 
            // _error_list_flat
            // 
            this._error_list_flat.DataSetName = "error_list_flat";
            this._error_list_flat.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema;
            // 
            // panel1
            // 
            this.panel1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.panel1.BackColor = System.Drawing.SystemColors.ButtonShadow;
            this.panel1.Controls.Add(this.button_load_error_list);
            this.panel1.Controls.Add(this.button_show_hide_error_list);
            this.panel1.Location = new System.Drawing.Point(7, 9);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(545, 25);
            this.panel1.TabIndex = 8;
            // 
            // button_load_error_list
            // 
            this.button_load_error_list.Enabled = false;
            this.button_load_error_list.Location = new System.Drawing.Point(89, 1);
            this.button_load_error_list.Name = "button_load_error_list";
            this.button_load_error_list.Size = new System.Drawing.Size(82, 23);
            this.button_load_error_list.TabIndex = 5;
            this.button_load_error_list.Text = WSCEditorResourseManager.GetString("load");
            this.button_load_error_list.UseVisualStyleBackColor = true;
            this.button_load_error_list.Visible = false;
            this.button_load_error_list.Click += new System.EventHandler(this.button_load_error_list_Click);
            // 
            // button_show_hide_error_list
            // 
            this.button_show_hide_error_list.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.button_show_hide_error_list.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.button_show_hide_error_list.Location = new System.Drawing.Point(449, 6);
            this.button_show_hide_error_list.Name = "button_show_hide_error_list";
            this.button_show_hide_error_list.Size = new System.Drawing.Size(91, 15);
            this.button_show_hide_error_list.TabIndex = 4;
            this.button_show_hide_error_list.Text = WSCEditorResourseManager.GetString("ShowHide");
            this.button_show_hide_error_list.UseVisualStyleBackColor = true;
            this.button_show_hide_error_list.Click += new System.EventHandler(this.button_show_hide_error_list_Click_1);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(15, 15);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(48, 13);
            this.label2.TabIndex = 6;
            this.label2.Text = WSCEditorResourseManager.GetString("ErrorList");
            // 
            // errorListPanelMngr
            // 
            this.Controls.Add(this.label2);
            this.Controls.Add(this.dataGridView_error_list);
            this.Controls.Add(this.panel1);
            this.Name = "errorListPanelMngr";
            this.Size = new System.Drawing.Size(559, 327);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.mouseMove);
            this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.mouseUp);
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView_error_list)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.errorflatBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this._error_list_flat)).EndInit();
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
		}

		#region Private Methods

		#region Private Data
        System.ComponentModel.IContainer components;
        System.Windows.Forms.DataGridView dataGridView_error_list;
        System.Windows.Forms.Panel panel1;
        System.Windows.Forms.Button button_show_hide_error_list;
        System.Windows.Forms.Label label2;
        private error_list_flat _error_list_flat;

        int _show_y = _min_y;
        int _capture_line_y = 5;
        private Result _result = new Result();


        private class StatusCell : System.Windows.Forms.DataGridViewImageCell
        {
            public StatusCell() : base()
            {
                ImageLayout = System.Windows.Forms.DataGridViewImageCellLayout.Normal;
            }

            protected override object GetFormattedValue(object value, int rowIndex,
                ref System.Windows.Forms.DataGridViewCellStyle cellStyle,
                System.ComponentModel.TypeConverter valueTypeConverter,
                System.ComponentModel.TypeConverter formattedValueTypeConverter,
                System.Windows.Forms.DataGridViewDataErrorContexts context)
            {

                string strImage = "el_NotExists.gif";

                ErrorCode useStatus = ErrorCode.NotExists;
                StatusColumn statusColumn = this.OwningColumn as StatusColumn;
                if (statusColumn != null)
                {
                    useStatus = statusColumn.DefaultStatus;
                }

                if ((value is ErrorCode) || (value is Int32) || (value is String))
                {
                    // See if we can convert
                    useStatus = (ErrorCode)Convert.ToInt16(value, CultureInfo.InvariantCulture);
                }
                strImage = (string)(errorCodeToImage[useStatus]);
                
                Assembly executingAssembly = Assembly.GetExecutingAssembly();
                string assemblyPath = executingAssembly.CodeBase.Replace(executingAssembly.ManifestModule.Name, "");

                System.Drawing.Image image = InternalUtils.GetImageA(assemblyPath + "icons/" + strImage);


                cellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.TopCenter;
                Tag = Convert.ToInt16(value, CultureInfo.InvariantCulture);
                return image;
            }
        }

        internal class StatusColumn : System.Windows.Forms.DataGridViewColumn
        {
            public StatusColumn() : base(new StatusCell())
            {
            }

            private ErrorCode m_DefaultStatus = ErrorCode.NotExists;

            public ErrorCode DefaultStatus
            {
                get
                {
                    return m_DefaultStatus;
                }
                set
                {
                    m_DefaultStatus = value;
                }
            }

            public override object Clone()
            {
                StatusColumn retVal = (base.Clone() as StatusColumn);
                retVal.DefaultStatus = m_DefaultStatus;
                return retVal;
            }

            public override System.Windows.Forms.DataGridViewCell CellTemplate
            {
                get
                {
                    return base.CellTemplate;
                }
                set
                {
                    // StatusColumns are designed to only contain StatusCells
                    if (value == null ||
                        !(value is StatusCell))
                    {
                        throw new ArgumentException("Invalid cell type, StatusColumns can only contain StatusCells");
                    }
                }
            }
        }


        private static System.Collections.Hashtable errorCodeToImage = new Hashtable();

		private System.Windows.Forms.BindingSource errorflatBindingSource;
		private System.Windows.Forms.DataGridViewTextBoxColumn typeDataGridViewTextBoxColumn;
		private System.Windows.Forms.DataGridViewTextBoxColumn propertyDataGridViewTextBoxColumn;
		private System.Windows.Forms.DataGridViewTextBoxColumn expectedDataGridViewTextBoxColumn;
		private System.Windows.Forms.DataGridViewTextBoxColumn currentDataGridViewTextBoxColumn;
		private errorListPanelMngr.StatusColumn codeDataGridViewTextBoxColumn;

		public errorListPanelMngr()
		{
			InitializeComponent();

            errorCodeToImage.Clear();

            errorCodeToImage.Add(ErrorCode.NotExists, "el_NotExists.gif");
            errorCodeToImage.Add(ErrorCode.DifferentType, "el_DifferentType.gif");
            errorCodeToImage.Add(ErrorCode.DifferentDataSource, "el_DifferentDataSource.gif");
            errorCodeToImage.Add(ErrorCode.HasDifferentRelated, "el_HasDifferentRelated.gif");
            errorCodeToImage.Add(ErrorCode.HasDifferentSource,"el_HasDifferentSource.gif");
	
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}
		#endregion
        private System.Windows.Forms.Button button_load_error_list;
		#endregion
	}

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.1432")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class Result 
    {
        private object[] itemsField;

        [System.Xml.Serialization.XmlElementAttribute("error", typeof(error))]
        [System.Xml.Serialization.XmlElementAttribute("type", typeof(ResultType), Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public object[] Items {
            get {
                return this.itemsField;
            }
            set {
                this.itemsField = value;
            }
        }
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.1432")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class error 
    {
        private string typeField;

        private string propertyField;

        private string codeField;

        private string expectedField;

        private string currentField;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string type {
            get {
                return this.typeField;
            }
            set {
                this.typeField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string property {
            get {
                return this.propertyField;
            }
            set {
                this.propertyField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string code {
            get {
                return this.codeField;
            }
            set {
                this.codeField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string expected {
            get {
                return this.expectedField;
            }
            set {
                this.expectedField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string current {
            get {
                return this.currentField;
            }
            set {
                this.currentField = value;
            }
        }
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.1432")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class ResultType 
    {
        private error[] errorField;

        private ResultTypeProperty[] propertyField;

        private string nameField;

        [System.Xml.Serialization.XmlElementAttribute("error")]
        public error[] error {
            get {
                return this.errorField;
            }
            set {
                this.errorField = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute("property", Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public ResultTypeProperty[] property {
            get {
                return this.propertyField;
            }
            set {
                this.propertyField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.1432")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class ResultTypeProperty 
    {
        private error[] errorField;

        private string nameField;

        [System.Xml.Serialization.XmlElementAttribute("error")]
        public error[] error {
            get {
                return this.errorField;
            }
            set {
                this.errorField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
    }
}
