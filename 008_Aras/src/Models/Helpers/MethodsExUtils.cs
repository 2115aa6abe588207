/*
 * Builds HTML and JavaScript text for rendering form fields: size styles and attributes, escaped
 * text, list values and client-side event handler code. Event handler generation is the central
 * path. GenerateOnChangeHandler calls GetEventHandlerCode, which, like AssignFieldEventEx, passes
 * each field event method body through PrepareEventHandlerCode and wraps it in a uniquely named
 * JavaScript function. Those function definitions are collected in the per-thread
 * allFieldsEventsFunctions list, while the returned strings contain only the calls, so the
 * collected definitions must be emitted into the same page for those calls to resolve. Names stay
 * unique through the per-thread functionsCount counter, which this class only ever increments.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web.Helpers;
using Models.AML.Enums;
using Models.AML.ItemTypes;

namespace Models.Helpers
{
	[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Utils")]
	public static class MethodsExUtils
	{
		/// <summary>
		/// Shared escaping patterns. Each matches one literal character, and Replace escapes every
		/// occurrence of it.
		/// </summary>
		private static readonly Regex RegExSlash = new Regex(@"\\", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
		private static readonly Regex RegExQuote = new Regex("'", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
		private static readonly Regex RegExAmp = new Regex("&", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
		private static readonly Regex RegExQuot = new Regex("\"", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
		private static readonly Regex RegExLt = new Regex("<", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
		private static readonly Regex RegExGt = new Regex(">", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);

		/// <summary>
		/// Per-thread store of generated JavaScript function definitions. [ThreadStatic] fields
		/// start null on every thread, which is why both generators create the list lazily before
		/// adding to it.
		/// </summary>
		[SuppressMessage("Microsoft.Design", "CA1002:DoNotExposeGenericLists")]
		[ThreadStatic]
		[SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible")]
		public static List<string> allFieldsEventsFunctions;
		/// <summary>
		/// Per-thread counter appended to generated function names, so two events with the same
		/// field and event name still get distinct names. It starts at 0 on each thread.
		/// </summary>
		[SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible")]
		[ThreadStatic]
		public static int functionsCount;

		public static bool UiIsFieldReadOnly(Field field, Property property)
		{
			if (field == null) {
				throw new ArgumentNullException("field");
			}
			
			// Parsed as (property != null && property.ReadOnly) || field.IsDisabled. A disabled
			// field is read-only even with no property, and a null property alone never makes a
			// field read-only.
			return property != null && property.ReadOnly || field.IsDisabled;
		}

		public static FieldSizeInfo UiGetFieldSizeInfo(Field field)
		{
			if (field == null)
			{
				throw new ArgumentNullException("field");
			}

			var resultFieldSize = new FieldSizeInfo();
			
			var displayLengthUnit = field.DisplayLengthUnit;
			var displayLength = field.DisplayLength.Value;

			// Worked cases: length "20" with unit "px" gives Style "width: 20px;". Length "20"
			// with no unit gives Attribute size="20" and no Style. An empty or null length ignores
			// the unit and falls back to a 115px width.
			if (!string.IsNullOrEmpty(displayLength))
			{
				if (!string.IsNullOrEmpty(displayLengthUnit))
				{
					resultFieldSize.Style = "width: " + displayLength + displayLengthUnit + ';';
				}
				else
				{
					resultFieldSize.Attribute = "size=\"" + displayLength + "\"";
				}
			}
			else
			{
				resultFieldSize.Style = "width: 115px;";
			}

			return resultFieldSize;
		}

		public static OnChangeHandlerModel GenerateOnChangeHandler(FieldType fieldType, Field field, Property property, string mode)
		{
			if (field == null){
				throw new ArgumentNullException("field");
			}
			if (property == null){
				throw new ArgumentNullException("property");
			}
			
			var fieldId = field.Id;

			var dataType = property.DataType;
			var propertyRequired = property.IsRequired;
	
			var propertyPattern = (property.Pattern != null) ? property.Pattern.Value : string.Empty;
			var propertyName = property.Name;
			var dataSourceName = string.Empty;
			var dataSource = property.DataSource;
			if (dataSource != null) {
				dataSourceName = dataSource.Name;
			}
			// An item field with no data source name is handled as FieldType.Null, so none of the
			// data source lookup code below is generated for it.
			if (fieldType == FieldType.Item && string.IsNullOrEmpty(dataSourceName)) {
				fieldType = FieldType.Null;
			}
			
			// The pattern is embedded in single-quoted JavaScript literals below. Each backslash
			// is replaced by four backslashes, and each ' becomes \', so a pattern such as it's is
			// emitted as it\'s.
			if (!string.IsNullOrEmpty(propertyPattern))
			{
				propertyPattern = RegExSlash.Replace(propertyPattern, @"\\\\");
				propertyPattern = RegExQuote.Replace(propertyPattern, @"\'");
			}
			else {
				propertyPattern = string.Empty;
			}

			// When no stored length is set, the JavaScript keyword undefined is emitted unquoted,
			// so the generated propertyDef gets stored_length: undefined instead of a number.
			var propStoredLength = "undefined";
			var storedLength = property.StoredLength;
			if (storedLength != null && !storedLength.IsNull){
				propStoredLength = storedLength.Value;
			}

			var onChangeHandlerName = "user$" + fieldId + "$onchange";
			var onBlurHandlerName = "user$" + fieldId + "$onblur";

            // Wraps the field's own onchange event methods, or just return true when it has none,
            // in a function whose name embeds the field id. GetEventHandlerCode also records the
            // method bodies in allFieldsEventsFunctions.
            string userOnChangeCode = @"<script type=""text/javascript"">
					function " + onChangeHandlerName + @"(event)
					{
					" + GetEventHandlerCode(field, "onchange", false, "return true;") + @"
					}
				 </script>"; 
			
			// Global flag declared by userOnBlurCode. Blur validation sets it to true instead of
			// returning false, and the generated change code reads it to ask the user whether to
			// keep editing.
			var fieldValIsInvalidVarName = "fieldValIsInvalid$" + fieldId;
		    var userOnBlurCode = @"
				<script type=""text/javascript"">
					var " + fieldValIsInvalidVarName + @" = false;
					function " + onBlurHandlerName + @"(event) {
						" + GetEventHandlerCode(field, "onblur", false, "return true;") + @"
					}
				</script>";

			// The blur code first fills srcElement from target for event objects that only provide
			// target, then clears the invalid flag before revalidating.
			var onBlurCode = @"  if (!event.srcElement) event.srcElement = event.target;
					" + fieldValIsInvalidVarName + " = false;";
			
		    // For every field except these two ids, the user onchange function runs first and a
		    // false result stops the blur code. For the two ids, the same call is appended at the
		    // end instead, after the external handler.
		    if (fieldId != "F2A604BAD42A4889A07BCE28CAA5FF83" && fieldId != "CB7A850CC0BC437CA3B8CADA84060A89")
		    {
				// calls user$id$onchange function
				onBlurCode += "var ures = " + onChangeHandlerName + "(event);\r\n\t\t\t\t\tif (ures == false) return false;\n";
			}
			onBlurCode +=

				//if related data src fields exist 
				((fieldType == FieldType.Item)?
					//create dS var
					"var dS = '" + dataSourceName + 
					//and perform check for new value in data source 
					"';\n" +
					"if (event.srcElement.tagName!='INPUT' &amp;&amp; !window.document.isEditMode) return ures;\n" +
					//search editor passes new sleectecd value as searchlist value so we just use this value as id
					//we skip all next checks and manipulations (aras.uiGetItemByKeyedName)
					//because of getting error without next IF check (Uncaught TypeError: Unable to get property 'id' of undefined or null reference at getServerItem)
					"if (bFromSearch)\n" +
					"{\n" +
						"\tbFromSearch = false;\n" +
						"\treturn true;\n" +
						"}\n"
				:"")+
				//Get value from the field
				"var val = event.srcElement.value;\n"
				+
				(dataType == "md5"? "val=aras.calcMD5(val);\n":"");

			//search editor does not require validation on fields, also there is structure problem: search
			//event$handler  and prop$onchange must be separate functions, otherwise we cannot remove
			//event$handler from there and someone script can generate and interrupt the search.
			//So we keep event$handler only, do not add onchange code.
			if (mode != "search")
			{
				//We need to prevent setting focus on invalid field
				//because setting focus on invalid field may arise additional errors
				//for example if field invalid field has autocomplete datasource 
				//and value is invalid (deleted item for example), editor will 
				//perform additional request to working Aras server to show datasource drawer
				//and this leads to other errors in message reporting and so on.
				var codeToSetInvalidValueFormat = fieldValIsInvalidVarName + " = true;\nreturn true;\n";

				// For item fields, a non-empty entry is looked up by keyed name in the data source
				// and the result replaces val. A miss stores a prompt in aras.ValidationMsg and
				// flags the value invalid.
				onBlurCode += (fieldType == FieldType.Item)?
					"if (val) {\n" +
					"\tval = aras.uiGetItemByKeyedName(dS, val);\n" +
					"\tif (!val) {\n" +
					"\t\taras.ValidationMsg" + " = 'Value entered does not exist for item type ' + dS + '. Edit again?';\n" +
						codeToSetInvalidValueFormat +
					"\t}\n" +
					"}\n"
				:"";

				// Json.Encode turns the bool into true or false. The pattern and data type go into
				// quoted literals, which is why the pattern escaping above is needed here.
				onBlurCode +=
					"var propertyDef = {\n" +
					"		data_type	: '" + dataType +"',\n" +
					"		is_required  : " + Json.Encode(propertyRequired) + ",\n" +
					"		pattern	  : '" + propertyPattern +"',\n" +
					"		stored_length: " + propStoredLength + "\n" +
					"	};\n" +
					"if (!aras.isPropertyValueValid(propertyDef, val)) {\n" +
					 codeToSetInvalidValueFormat +
					"}\n";
			}

			// Runs in every mode, including search. It passes val after MD5 hashing or item lookup
			// where those were applied.
			onBlurCode +=
				// call external event handler if enabled
				"\tif (window.handleItemChange) {\n" +
				"\t\thandleItemChange('" + propertyName + "', val, '" + dataType + "', '" + propertyPattern + "');\n" +
				"}\n";
            
		    if (fieldId == "F2A604BAD42A4889A07BCE28CAA5FF83" || fieldId == "CB7A850CC0BC437CA3B8CADA84060A89")
		    {
				// calls user$id$onchange function
				onBlurCode += "var ures=" + onChangeHandlerName + "(event);\nif (ures == false) return false;\n";
			}

			// The change code ignores events in the capturing (1) and bubbling (3) phases, so only
			// the at-target phase runs the check. If the last blur flagged the value invalid, the
			// user is asked whether to continue editing. Declining restores the stored value from
			// window.document.item: a nested Item element's keyed name first, then a keyed_name
			// attribute, then the text converted from neutral format. A password field with no
			// stored value gets ***. After a restore, the flag is cleared and the user onchange
			// function runs again.
			var onChangeCode =
				"if(event.eventPhase == 3 ||event.eventPhase == 1){return;};\n" +
				"if (" + fieldValIsInvalidVarName + ") {\n" +
				"	field = this; setTimeout('field.focus();',0);\n" +
				"	var continueEdit = aras.confirm(" + "aras.ValidationMsg, window);\n" +
				"	if (continueEdit) {\n" +
				"		field = this; setTimeout('field.focus();',0);\n" +
				"		return;\n" +
				"	}\n" +
				"	else {\n" +
				"		var valueIsRestored = false;\n" +
				"		if (window.document.item) {\n" +
				"			var oldValue = window.document.item.selectSingleNode('" + propertyName + "/Item');" + "\n" +
				"			if (oldValue == null) oldValue = window.document.item.selectSingleNode('" + propertyName + "');" + "\n" +
				"			if (oldValue == null) {\n" +
				"				this.value = '" + (fieldType == FieldType.Password ? "***" : "") + "';" + "\n" +
				"			}\n" +
				"			else if (oldValue.baseName == 'Item') {\n" +
				"				this.value = aras.getKeyedNameEx(oldValue);" + "\n" +
				"			}\n" +
				"			else if (oldValue.getAttribute('keyed_name') != null) {\n" +
				"				this.value = oldValue.getAttribute('keyed_name');" + "\n" +
				"			}\n" +
				"			else {\n" +
				"				this.value = aras.convertFromNeutral(oldValue.text, '" + dataType + "', '" + propertyPattern + "');" + "\n" +
				"			}\n" +
				"			valueIsRestored = true;\n" +
				"		}\n" +
				"		" + fieldValIsInvalidVarName + " = false;\n" +
				"		if (valueIsRestored) " + onChangeHandlerName + "(event);\n" +
				"	}\n" +
				"}\n" +
				"var ures = " + onBlurHandlerName + "(event);\n" +
				"return ures;";
				        
			return new OnChangeHandlerModel 
			{
				UserOnBlurCode = userOnBlurCode,
				UserOnChangeCode = userOnChangeCode,
				OnBlurCode = onChangeCode,
				OnChangeCode = onBlurCode
			};
		}

		[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Stmt")]
		[SuppressMessage("Microsoft.Design", "CA1011:ConsiderPassingBaseTypesAsParameters")]
		public static string GetEventHandlerCode(Field field, string eventName, bool useAsAttributeValue, string defaultReturnStmt)
		{
			if (field == null){
				throw new ArgumentNullException("field");
			}
			// A null default statement becomes empty, so the text appended after the catch block
			// is never null.
			if (defaultReturnStmt == null) {
				defaultReturnStmt = string.Empty;
			}

			if (allFieldsEventsFunctions == null) {
				allFieldsEventsFunctions = new List<string>();
			}

			// The default statement gets the same preparation as method code: the srcElement
			// prelude is prepended, this is replaced, and entities are escaped when the result is
			// used as an attribute value.
			defaultReturnStmt = PrepareEventHandlerCode(null, defaultReturnStmt, useAsAttributeValue);
			List<FieldEvent> events;
			// Only FieldEvent relationships whose event name matches eventName, ignoring case, are
			// kept. When none match, the prepared default statement is returned on its own, with
			// no try block.
			if (field.Relationships.Items.Any())
			{
			    events = field.Relationships.Items
                    .Where(item => item.Type == ItemNodeType.FieldEvent && String.Equals(((FieldEvent)item).Event, eventName, StringComparison.OrdinalIgnoreCase))
                    .Select(item => (FieldEvent)item)
                    .ToList();
			}
			else
			{
				events = null;
			}
			if (events == null || !events.Any()){
				return defaultReturnStmt;
			}
			var resultContent = "try\n{\n";

			foreach (var evt in events) {
                // Example: field id ABC, event onchange and counter 3 give func$ABC$_onchange3.
                // The counter advances for every matching event, even one skipped below for having
                // no method code.
                var functionName = "func$" + field.Id + "$_" + eventName + functionsCount++;
                if (evt.RelatedId != null && evt.RelatedId.Item != null && !string.IsNullOrEmpty(evt.RelatedId.Item.MethodCode)) {
                    var methodContent = evt.RelatedId.Item.MethodCode;
	                methodContent = PrepareEventHandlerCode(evt.RelatedId.Item.Name, methodContent, false);
                    var newContent =
	                    "function " + functionName + "(event)\n" +
	                    "{\n" + methodContent + "\n" +
	                    "/*Fix for mistakes with missed closing comments brackets*/\n}\n";
	                // The definition goes to the shared list, not into the returned text, which
	                // only calls it. A false return from any handler stops the remaining ones.
	                allFieldsEventsFunctions.Add(newContent);

                    resultContent += "if(" + functionName + "(event) === false) return false;\n";
				}
			}

			// On an exception, the catch block reports through aras.AlertError with resource-based
			// texts and returns false. The default statement after it therefore runs only when no
			// handler threw or returned false.
			resultContent +=
			"}\n" +
			"catch(exp)\n" +
			"{\n" +
			"aras.AlertError(aras.getResource('','ui_methods_ex.event_handler_failed'), aras.getResource('','ui_methods_ex.event_handler_failure_msg', exp.description ? exp.description : (exp + ' [' +arguments.callee.toString()+ ']')), aras.getResource('','common.client_side_err'));\n" +
			"return false;\n" +
			"}\n";
			resultContent += defaultReturnStmt + "\n";
			return resultContent;
		}

		public static string AssignFieldEventEx(Field field, string skipEvents, List<AdditionalEvent> additionalEvents)
		{
			if (field == null){
				throw new ArgumentNullException("field");
			}
			var result = string.Empty;
			// skipEvents is tested as a substring, so with "onchange,onblur" both of those events
			// are skipped, as is any event name contained in that text.
			if (skipEvents == null) {
				skipEvents = string.Empty;
			}
			if (allFieldsEventsFunctions == null) {
				allFieldsEventsFunctions = new List<string>();
			}	
			var ecount = 0;	
			//Dictionary for generated event
            var addToContent = new Dictionary<string, string>();
            // Events are grouped by name in addToContent, so several handlers for one event end up
            // in one try block of one attribute.
            if (field.Relationships.Items.Any(item => item.Type == ItemNodeType.FieldEvent)) {
                var events = field.Relationships.Items
                    .Where(item => item.Type == ItemNodeType.FieldEvent && !string.IsNullOrEmpty(((FieldEvent)item).Event))
                    .Select(item => (FieldEvent)item)
                    .ToList();
	        	foreach (var evt in events) {
	        		var evtName = evt.Event;
	        		if (skipEvents.Contains(evtName)) {
	        			continue;
	        		}
					// Unlike GetEventHandlerCode, this path applies no case-insensitive name
					// match. A related item with empty method code still gets a wrapper function.
					var functionName = "func$" + field.Id + "$_" + evtName + functionsCount++;
	                if (evt.RelatedId != null && evt.RelatedId.Item != null) {
	                    var methodContent = evt.RelatedId.Item.MethodCode;
	                    methodContent = PrepareEventHandlerCode(evt.RelatedId.Item.Name, methodContent, false);
	                    var newContent =
		                    "function " + functionName + "(event)\n" +
		                    "{\n" + methodContent + "\n" +
		                    "/*Fix for mistakes with missed closing comments brackets*/\n}\n";
		                allFieldsEventsFunctions.Add(newContent);
	                	ecount = AssignFieldEventExHelper(evtName, "	if (" + functionName + "(event) === false)\n		return false;\n", ecount, addToContent);
	                }
				}
			}

            // Additional handlers are appended after the generated ones for the same event name,
            // or open a new entry if the field had none for that name.
            if (additionalEvents != null)
            {
                // combine additionalEvents and generatedEvents
                foreach (var additionalEvent in additionalEvents)
                {
                    ecount = AssignFieldEventExHelper(additionalEvent.EventName, additionalEvent.EventHandler, ecount, addToContent);
                }
            }

			// Each entry is closed here: the open quote and try block from
			// AssignFieldEventExHelper get a catch block and a closing quote, giving text shaped
			// like onclick = "try{...}catch(exp){...}".
			foreach (var eventContent in addToContent) {
				result +=
				eventContent.Value +
				"}\n" +
				"catch(exp)\n" +
				"{\n" +
				"	aras.AlertError(aras.getResource('','ui_methods_ex.event_handler_failed'), aras.getResource('','ui_methods_ex.event_handler_failure_msg', exp.description ? exp.description : exp), aras.getResource('','common.client_side_err'));\n" +
				"	return false;\n" +
				"}\"";
			}
		
			return result;
		}

		public static int AssignFieldEventExHelper(string eventName, string eventHandler, int count, Dictionary<string, string> addToContent)
		{
			if (addToContent == null) {
				throw new ArgumentNullException("addToContent");
			}
			
			// The first use of an event name opens the attribute value and its try block. Later
			// calls only append, so an entry stays incomplete until AssignFieldEventEx adds the
			// catch and closing quote.
			if (!addToContent.ContainsKey(eventName))
			{
				//we open string with " here to continue it below this condition in outer procedure
                addToContent[eventName] = eventName + " = \"\n" +
				"try\n{\n";
			}
			// append generated content
			addToContent[eventName] += "\n"
					// appended close " in outer procedure (AssignFieldEventEx) to end attribute value
					+ eventHandler
					+ "\n";
			return count;
		}
		
		[SuppressMessage("Microsoft.Design", "CA1034:NestedTypesShouldNotBeVisible")]
		public class OnChangeHandlerModel
		{
			public string UserOnBlurCode{ get; set; }

			public string UserOnChangeCode{ get; set; }
			public string OnBlurCode{ get; set; }
			
			public string OnChangeCode{ get; set; }
		}

		[SuppressMessage("Microsoft.Design", "CA1034:NestedTypesShouldNotBeVisible")]
		public class FieldSizeInfo
		{
			public string Style { get; set; }
			public string Attribute { get; set; }

		}

		[SuppressMessage("Microsoft.Design", "CA1034:NestedTypesShouldNotBeVisible")]
		public class AdditionalEvent
		{
			public string EventName { get; set; }
			public string EventHandler { get; set; }
		}
		

		[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "js")]
		public static string PrepareEventHandlerCode(string methodNameForHack, string jsCode, bool useAsAttributeValue)
		{
			// For a fixed set of method names, compared in upper case, top.aras references are
			// rewritten to aras. For three of those names, any remaining whole-word top also
			// becomes aras.getMostTopWindowWithAras(window).
			var hackFunctionsSet = new HashSet<string> { "PE_AMLEDITORSAVECLICK", "SHOW CLASS-SPECIFIC FIELDS", "CHECKAFFECTEDTYPEONFORM", "CHECK START AND FINISH DATES", 
				"PM_ACT2SYNCSTARTDUETARGETDATES", "PM_PROJECTONADD_ONDATECHANGED", "CHECKINTEGER" };

			if (!string.IsNullOrEmpty(methodNameForHack) && hackFunctionsSet.Contains(methodNameForHack.ToUpperInvariant())) {
				jsCode = Regex.Replace(jsCode, @"\btop.aras\b", @"aras");

				var definitelyTop = new HashSet<string>{"PE_AMLEDITORSAVECLICK", "CHECKAFFECTEDTYPEONFORM", "PM_PROJECTONADD_ONDATECHANGED"};
				if (definitelyTop.Contains(methodNameForHack.ToUpperInvariant())) {
					jsCode = Regex.Replace(jsCode, @"\btop\b", @"aras.getMostTopWindowWithAras(window)");
				}
			}

            // Every whole-word this becomes srcElement. The prepended line binds srcElement to
            // window.event.srcElement, event.srcElement or event.target, whichever exists first.
            var thisRegEx = new Regex(@"\bthis\b", RegexOptions.Compiled | RegexOptions.CultureInvariant);
            var resultJS = "var srcElement= window.event ? window.event.srcElement : event.srcElement ? event.srcElement : event.target;\n" + thisRegEx.Replace(jsCode, @"srcElement");
			resultJS = thisRegEx.Replace(resultJS, @"srcElement");

			// & is escaped before the double quote, so the ampersand of &quot; is not escaped a
			// second time. This keeps the code valid inside a double-quoted HTML attribute.
			if (useAsAttributeValue){
				resultJS = RegExAmp.Replace(resultJS, "&amp;");
				resultJS = RegExQuot.Replace(resultJS, "&quot;");
			}

			return resultJS;
		}


		public static TextAreaSizeInfo UiGetTextAreaSizeInfo(Field field)
		{
			if (field == null)
			{
				throw new ArgumentNullException("field");
			}

			var textAreaSize = new TextAreaSizeInfo();
			var textAreaRows = field.TextAreaRows.Value;
			var textAreaCols = field.TextAreaCols.Value;
			var isWidthDefault = false;
			var isHeghtDefault = false;

			// Missing rows or cols fall back to 28 and 114, and those defaults are always sized in
			// px. Worked case: unit em, rows unset and cols 40 give Style "height: 28px; width:
			// 40em;".
			if (textAreaRows == null)
			{
				textAreaRows = "28";
				isHeghtDefault = true;
			}

			if (textAreaCols == null)
			{
				textAreaCols = "114";
				isWidthDefault = true;
			}

			var displayLengthUnit = field.DisplayLengthUnit;

			if (!string.IsNullOrEmpty(displayLengthUnit))
			{
				// Note!! Different browsers treat 'rows' and 'cols' TextArea attributes differently and each has it's own way to teats them as width and height
				// To be consistent in styling i thought concentrating on 'style' attribute to set sizes would be the wise appeoach, hence providing sizes in 
				// same unit type as other fields inorder to behave same way as rest of the fields do.
				textAreaSize.Style = "height: " + textAreaRows + (isHeghtDefault ? "px" : displayLengthUnit) +
					"; width: " + textAreaCols + (isWidthDefault ? "px" : displayLengthUnit) + ";";
			}
			else
			{
				// Without a unit, explicit values become cols and rows attributes while defaults
				// go to Style. For example, cols 40 with rows unset gives Attribute cols='40' and
				// Style " height: 28px".
				if (isWidthDefault)
				{
					textAreaSize.Style = textAreaSize.Style + "width: " + textAreaCols + "px;";
				}
				else
				{
					textAreaSize.Attribute = textAreaSize.Attribute + "cols='" + textAreaCols + "'";
				}

				if (isHeghtDefault)
				{
					textAreaSize.Style = textAreaSize.Style + " height: " + textAreaRows + "px";
				}
				else
				{
					textAreaSize.Attribute = textAreaSize.Attribute + "rows='" + textAreaRows + "' ";
				}
			}

			return textAreaSize;
		}

		[SuppressMessage("Microsoft.Design", "CA1034:NestedTypesShouldNotBeVisible")]
		public class TextAreaSizeInfo
		{
			public string Style { get; set; }
			public string Attribute { get; set; }
		}

		public static string PreserveTags(string input)
		{
			if (string.IsNullOrEmpty(input))
			{
				return input;
			}

			// & is replaced first, so the ampersands introduced by &lt; and &gt; are not escaped
			// again. For example, <b> & c becomes &lt;b&gt; &amp; c.
			input = RegExAmp.Replace(input, "&amp;");
			input = RegExLt.Replace(input, "&lt;");
			input = RegExGt.Replace(input, "&gt;");

			return input;
		}

		[SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "3")]
		[SuppressMessage("Microsoft.Design", "CA1002:DoNotExposeGenericLists")]
		public static List<Item> GetListValues(List<Item> listInfo, List<Item> filterListInfo, string listId, string listType)
		{
		    List<Item> listValue;
		    // A "filter list" is searched in filterListInfo and yields its FilterValue
		    // relationships. Any other list type uses listInfo and its Value relationships. An id
		    // with no match gives an empty list, not null.
		    if (listType.Equals("filter list"))
		    {
                var item = filterListInfo.FirstOrDefault(currentItem => currentItem.Id == listId);
                listValue = (item != null) ? item.Relationships.Items.Where(currentItem => currentItem.Type == ItemNodeType.FilterValue).ToList() : new List<Item>();
            }
		    else
		    {
		        var item = listInfo.FirstOrDefault(currentItem => currentItem.Id == listId);
		        listValue = (item != null)
		            ? item.Relationships.Items.Where(currentItem => currentItem.Type == ItemNodeType.Value).ToList()
		            : new List<Item>();
		    }

		    return listValue;
		}

		public static string GetResource(Dictionary<string, string> resources, string resourceName)
		{
			// When resourceName is absent, FirstOrDefault yields a default pair, so the method
			// returns null instead of throwing.
			return resources.FirstOrDefault(item => item.Key.Equals(resourceName)).Value;
		}
	}
}
