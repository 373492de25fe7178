Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
''' <summary>
''' Translates the wizard's English texts. An exact match in EnglishKeys is tried first. Otherwise,
''' fixed patterns handle messages that embed numbers or names. Anything else is returned unchanged.
''' </summary>
Friend NotInheritable Class AiWizardLocalization
    ''' <summary>
    ''' Keys compare ordinally, so one changed character in a caller's literal, a parser message or
    ''' an instruction line makes that text show untranslated. Each English text may occur only
    ''' once, because a duplicate key makes this initializer throw on first use of the class. The
    ''' 5000-record and 30-option entries embed the current limits and match only while those values
    ''' stay the same.
    ''' </summary>
    Private Shared ReadOnly EnglishKeys As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
    {"AI JSON Import Wizard - OMRSheetDesigner", "WindowTitle"},
    {"AI JSON IMPORT WIZARD", "HeaderTitle"},
    {"Prepare a prompt, review AI-generated JSON, then approve the records.", "HeaderSubtitle"},
    {"1  DATA TYPE", "DataTypeHeading"},
    {"2  IMAGE SOURCE", "ImageSourceHeading"},
    {"STUDENT BATCH DETAILS", "StudentGroupHeading"},
    {"School", "School"},
    {"Grade", "Grade"},
    {"Class / Section", "ClassSection"},
    {"Uses attached images", "UsesImages"},
    {"No images (text prompt)", "NoImages"},
    {"For student names, images are mandatory. Attach them in your chosen AI service.", "ImagesHelp"},
    {"3  BLANK JSON TEMPLATE", "BlankTemplateHeading"},
    {"Download Blank Template", "DownloadTemplate"},
    {"Save Prompt...", "SavePrompt"},
    {"Open Saved Prompt...", "OpenSavedPrompt"},
    {"The program never uploads images or uses a paid AI API. You provide images to your chosen AI tool.", "InfoNoApi"},
    {"PROMPT - write your request above the automatically generated JSON instructions", "PromptHeading"},
    {"Copy Prompt", "CopyPrompt"},
    {"Paste AI JSON", "PasteAiJson"},
    {"Open JSON File...", "OpenJsonFile"},
    {"REVIEW - check the rows you want to import (double-click to edit)", "ReviewHeading"},
    {"Student Name", "StudentName"},
    {"Status", "StatusHeader"},
    {"Select Valid", "SelectValid"},
    {"Edit Selected", "EditSelected"},
    {"Remove Selected", "RemoveSelected"},
    {"Close", "Close"},
    {"Add to Database", "AddDatabase"},
    {"Save Reviewed JSON", "SaveReviewed"},
    {"0 rows", "ZeroRows"},
    {"Ready. Attach student list images to the AI chat; paste its JSON answer here.", "InitialStatus"},
    {"Student Names", "TypeStudents"},
    {"True / False Questions", "TypeTrueFalse"},
    {"Multiple Choice Questions", "TypeMCQ"},
    {"Matching Questions", "TypeMatching"},
    {"Fill in the Blank Questions", "TypeFillBlank"},
    {"Essay Questions", "TypeEssay"},
    {"Word Bank Questions", "TypeWordBank"},
    {"Statement", "Statement"},
    {"Answer", "Answer"},
    {"Question / statement", "QuestionStatement"},
    {"Answer / options", "AnswerOptions"},
    {"Ready", "Ready"},
    {"Invalid field", "InvalidField"},
    {"Possible duplicate", "PossibleDuplicate"},
    {"INVALID", "InvalidMarker"},
    {"True", "True"},
    {"False", "False"},
    {"Save", "Save"},
    {"Cancel", "Cancel"},
    {"Save Changes", "SaveChanges"},
    {"Student names MUST come from images provided to the AI tool. No guessing or identity numbers.", "StudentSourceHelp"},
    {"True/False questions may use textbook images OR a text-only request. Teacher review is required.", "TFSourceHelp"},
    {"Questions may use textbook images OR a text-only request. Review all answers before import.", "OtherSourceHelp"},
    {"Extract all student names from the attached class-list images. Preserve the exact spelling and original order.", "DefaultStudents"},
    {"Write 10 true/false questions about the history of Vietnam for Grade 5, with the correct answers.", "DefaultTF"},
    {"Create 10 four-option multiple choice questions on the requested lesson, with exactly one correct answer per question.", "DefaultMCQ"},
    {"Create matching exercises with two lists and explicit correct left/right pairs for each question.", "DefaultMatching"},
    {"Create 10 fill-in-the-blank statements, each with exactly one correct missing word. The teacher will combine the selected statements into a shared word pool.", "DefaultFillBlank"},
    {"Write 10 word bank questions. Include the available words and the single correct choice for each question.", "DefaultWordBank"},
    {"Create 10 essay questions with an optional model answer and a positive whole-number maximum score for each question.", "DefaultEssay"},
    {"Changing the data type will clear the current review list. Continue?", "ChangeTypeWarning"},
    {"Confirm change", "ConfirmChange"},
    {"Write a request before saving it.", "EmptyRequest"},
    {"Empty prompt", "EmptyPrompt"},
    {"Save AI prompt", "SaveAiPrompt"},
    {"Text files (*.txt)|*.txt", "TextFileFilter"},
    {"AI prompt saved as UTF-8 text.", "PromptSaved"},
    {"Unable to save prompt", "UnableSavePrompt"},
    {"Open saved AI prompt", "OpenSavedAiPrompt"},
    {"Prompt file exceeds 1 MB.", "OpenPromptTooLarge"},
    {"The saved request is empty.", "OpenPromptEmpty"},
    {"Saved request loaded. JSON format was regenerated for the currently selected type.", "PromptLoaded"},
    {"Unable to open prompt", "UnableOpenPrompt"},
    {"Save blank JSON template", "SaveBlankJson"},
    {"JSON Files (*.json)|*.json", "JsonFilter"},
    {"Blank JSON template saved. Attach it together with the prompt and source images (if required).", "TemplateSaved"},
    {"Cannot save the blank template", "UnableSaveTemplate"},
    {"Enter your request at the beginning of the prompt.", "RequestRequired"},
    {"Request needed", "RequestNeeded"},
    {"Full prompt copied. Paste it into the AI service; attach images for Student Names.", "PromptCopied"},
    {"Unable to copy prompt", "UnableCopyPrompt"},
    {"The clipboard does not contain text.", "ClipboardEmpty"},
    {"Cannot read clipboard", "UnableReadClipboard"},
    {"Open AI-generated JSON", "OpenGeneratedJson"},
    {"JSON Files (*.json)|*.json|Text Files (*.txt)|*.txt", "JsonAndTextFilter"},
    {"JSON file exceeds the 10 MB safety limit.", "JsonTooLarge"},
    {"Unable to open JSON", "UnableOpenJson"},
    {"Edit the complete question below. Preserve the JSON property names and answer mapping.", "EditJsonHelp"},
    {"The question is incomplete or its answer mapping is invalid. Verify the template and all correct answers.", "IncompleteQuestion"},
    {"Invalid question", "InvalidQuestion"},
    {"Too much data", "TooMuchData"},
    {"The JSON text exceeds the 10 MB safety limit.", "JsonTextTooLarge"},
    {"Invalid JSON - no records were changed", "InvalidJsonTitle"},
    {"Replace the current review list with the new JSON?", "ReplaceReviewMessage"},
    {"Replace review", "ReplaceReviewTitle"},
    {"JSON loaded into review only. Nothing was written to the database.", "JsonLoaded"},
    {"Select exactly one record to edit.", "EditExactlyOne"},
    {"Edit record", "EditRecord"},
    {"Remove the selected records from the review list?", "RemoveSelectedMessage"},
    {"Remove records", "RemoveRecords"},
    {"Save reviewed JSON", "SaveReviewedJson"},
    {"Reviewed JSON saved to file. This does NOT update the database.", "ReviewedJsonSaved"},
    {"Failed to save reviewed JSON", "FailedSaveReviewed"},
    {"Database integration is not connected. Use 'Save Reviewed JSON' until the real database adapter is added.", "DbNotConnectedMessage"},
    {"Database not connected", "DbNotConnected"},
    {"Enter School, Grade and Class/Section for this student batch. They are never extracted from the images.", "StudentBatchRequired"},
    {"Batch details required", "BatchDetailsRequired"},
    {"Confirm import", "ConfirmImport"},
    {"Database importer confirmed the records were saved.", "SavedToDatabase"},
    {"The database importer reported success.", "ImportSuccess"},
    {"Import complete", "ImportComplete"},
    {"Not saved", "NotSaved"},
    {"The database importer rejected the operation. Check your application's database rules.", "DbRejected"},
    {"Database operation failed", "DbOperationFailed"},
    {"Edit Student Name", "EditStudentName"},
    {"Edit True/False Question", "EditTrueFalseQuestion"},
    {"Student name (keep exactly as shown in the source):", "StudentNameHelp"},
    {"Question statement:", "QuestionStatementHelp"},
    {"Correct answer:", "CorrectAnswer"},
    {"Text cannot be empty.", "TextCannotEmpty"},
    {"Validation", "Validation"},
    {"Unknown question type", "UnknownQuestionType"},
    {"' must be a string.", "JsonStringType"},
    {"' must be an array.", "JsonArrayType"},
    {"Too many entries in '", "TooManyEntries"},
    {"' must contain strings only.", "JsonOnlyStrings"},
    {"A question must be a JSON object.", "JsonQuestionObject"},
    {"'options' must be an array of no more than 30 options.", "JsonOptionsArray"},
    {"Each option must be an object.", "JsonEachOptionObject"},
    {"'pairs' must be an array of no more than 30 pairs.", "JsonPairsArray"},
    {"Each pair must be an object.", "JsonEachPairObject"},
    {"Unsupported structured question type.", "UnsupportedStructured"},
    {"Expected a JSON object at the root.", "ExpectedJsonRoot"},
    {"schemaVersion must be the number 1.", "SchemaVersionError"},
    {"The dataType field is missing or invalid.", "DataTypeError"},
    {"Limit exceeded: 5000 records per import.", "MaxRowsError"},
    {"Return valid UTF-8 JSON ONLY. No Markdown, no code fences, and no text outside JSON.", "ContractJsonOnly"},
    {"Use schemaVersion exactly 1 and the exact key names shown below.", "ContractSchema"},
    {"Return as many items as requested. Do not invent missing information.", "ContractMany"},
    {"STUDENT NAMES MODE: ATTACHED IMAGES ARE REQUIRED.", "ContractStudentMode"},
    {"Read only student NAMES visible in the attached images, across all pages.", "ContractStudentRead"},
    {"Copy names exactly as written, preserving Arabic and other characters and the source order.", "ContractStudentCopy"},
    {"Never guess, translate, normalize, correct unusual names, or manufacture a student.", "ContractStudentNoGuess"},
    {"Do not include identity numbers, school names, grades, phone numbers or any other personal information.", "ContractStudentPrivacy"},
    {"If no images were attached or names cannot be read, return students: [] instead of inventing names.", "ContractStudentNoImages"},
    {"TRUE/FALSE MODE WITH IMAGES: Use the attached textbook photos as your factual source.", "ContractTFImages"},
    {"Do not invent unsupported textbook facts; omit any question you cannot verify.", "ContractNoInvent"},
    {"TRUE/FALSE MODE WITHOUT IMAGES: Generate questions from the user's requested topic.", "ContractTFNoImages"},
    {"Do not claim verified alignment with a particular official textbook unless it has been supplied or verified.", "ContractNoVerifiedBook"},
    {"Every question must be a single declarative statement, not a question ending with '?'.", "ContractTFDeclarative"},
    {"'correctAnswer' MUST be a JSON boolean true or false (NOT strings, 1/0, or Arabic words).", "ContractTFBoolean"},
    {"Check each answer for factual accuracy. Avoid ambiguous or misleading statements.", "ContractTFCheck"},
    {"Use attached images/textbook pages as the source. Do not invent unsupported facts.", "ContractOtherImages"},
    {"Generate questions for the user-supplied subject/topic without claiming a verified textbook source.", "ContractOtherNoImages"},
    {"All question text and all answer options MUST have correct, checked answers. Teacher approval is required.", "ContractAllCheck"},
    {"Each question has options [{code,text}] (2-8 distinct options) and one correctAnswer equal to an option code.", "ContractMCQ"},
    {"Each question has at least two pairs [{left,right}]. Each left/right pair defines the correct connection. Never omit the mapping.", "ContractMatching"},
    {"Each question is ONE paragraph with ONE missing word. Use _____ in text and provide correctAnswer as a single word. Do NOT generate separate options per paragraph. The teacher builds the shared word pool from selected paragraphs; JSON never creates final questions.", "ContractBlank"},
    {"Each question has words (2-30 distinct words) and correctAnswer which MUST exactly match one listed word.", "ContractWordBank"},
    {"REQUIRED JSON STRUCTURE (replace the example values with real content):", "ContractStructure"}
    }
    ''' <summary>
    ''' The constructor is private and the class is NotInheritable, so it is never instantiated;
    ''' callers use only the Shared members T, Apply and Show.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Returns the display text for one English string. The exact table is checked first, then each
    ''' pattern below in order, and the first match wins. Text that fits none comes back unchanged.
    ''' Because of that, unknown or already translated text is safe to pass in again.
    ''' </summary>
    Public Shared Function T(value As String) As String
        ' Null and "" pass through, which keeps blank instruction lines and empty control texts
        ' intact.
        If String.IsNullOrEmpty(value) Then Return value
        ' TryGetValue fills this ByRef variable only when the text is found in the table.
        Dim key As String = Nothing
        ' The match is ordinal, so case, spacing and trailing punctuation must all be identical.
        ' "close" or "Close " would miss the "Close" entry and fall through to the patterns.
        If EnglishKeys.TryGetValue(value, key) Then
            ' The lookup key is "FormAIImportWizard." plus the table value, and the original
            ' English is passed as the second argument.
            Return OMRLanguageBridge.T("FormAIImportWizard." & key, value)
        End If
        ' Example: "Selected Matching Questions. The JSON format was updated automatically." gives
        ' typeName "Matching Questions" (prefix 9 characters, suffix 44). The type name is
        ' inserted as given and is not translated here.
        If value.StartsWith("Selected ", StringComparison.Ordinal) AndAlso value.EndsWith(". The JSON format was updated automatically.", StringComparison.Ordinal) Then
            ' The prefix ends in a space, and the suffix starts with a period that the prefix does
            ' not contain. The two cannot overlap, so the shortest matching value is 53 characters
            ' and gives an empty typeName rather than a negative length.
            Dim typeName = value.Substring("Selected ".Length, value.Length - "Selected ".Length - ". The JSON format was updated automatically.".Length)
            ' The type name captured from the English sentence becomes {0} in the translated
            ' template, so a translated template must keep exactly one placeholder.
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.TypeSelected", "Selected {0}. The JSON format was updated automatically."), typeName)
        End If
        ' Example: "12 rows / 10 valid" yields the groups "12" and "10". Because of ^ and $, only
        ' the full string matches.
        Dim counts = Regex.Match(value, "^(\d+) rows / (\d+) valid$")
        ' Both groups hold digits only, so a count with separators such as "1,200 rows / 10 valid"
        ' does not match and is shown untranslated.
        If counts.Success Then
            ' The counts are passed as the captured strings, in the same order as in the English
            ' text: total rows as {0}, valid rows as {1}.
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.RowCount", "{0} rows / {1} valid"), counts.Groups(1).Value, counts.Groups(2).Value)
        End If
        ' The unit is chosen from the captured English word and translated separately, so
        ' translated templates receive it as {1}.
        Dim add = Regex.Match(value, "^Add (\d+) reviewed (student\(s\)|question\(s\)) to the database\?$")
        ' The parentheses are escaped, so the pattern matches the literal "student(s)" or
        ' "question(s)" only. A singular "student" or a plural "students" would not match.
        If add.Success Then
            ' Only the two alternatives in the pattern can reach this line, so checking for
            ' "student" is enough to pick the unit. Example: "Add 3 reviewed question(s) to the
            ' database?" selects the QuestionsUnit text.
            Dim unit = If(add.Groups(2).Value.StartsWith("student", StringComparison.Ordinal), OMRLanguageBridge.T("FormAIImportWizard.StudentsUnit", "student(s)"), OMRLanguageBridge.T("FormAIImportWizard.QuestionsUnit", "question(s)"))
            ' Continuing the example, {0} receives "3" and {1} receives the translated unit, so a
            ' translated template can place the unit anywhere.
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.AddReviewedConfirm", "Add {0} reviewed {1} to the database?"), add.Groups(1).Value, unit)
        End If
        ' 5 is the length of "Edit ". Exact entries such as "Edit Student Name" are looked up
        ' earlier, so they never reach this branch.
        If value.StartsWith("Edit ", StringComparison.Ordinal) AndAlso value.EndsWith(" - JSON record", StringComparison.Ordinal) Then
            ' " - JSON record" is 14 characters. Example: "Edit Matching Questions - JSON record"
            ' has length 37, so Substring(5, 37 - 5 - 14) gives "Matching Questions". That name
            ' goes into the template untranslated.
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.EditJsonTitle", "Edit {0} - JSON record"), value.Substring(5, value.Length - 5 - " - JSON record".Length))
        End If
        ' Field names that contain an apostrophe don't match [^']+ and pass through untranslated.
        ' The same holds for the quoted-name patterns below.
        Dim mustString = Regex.Match(value, "^'([^']+)' must be a string\.$")
        ' The exact table holds only the fragment "' must be a string."; a full message such as
        ' "'text' must be a string." reaches this pattern instead.
        If mustString.Success Then
            ' The English template here begins with "Field ", so the shown English wording differs
            ' from the incoming message even when no translation exists for this key.
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.FieldMustString", "Field '{0}' must be a string."), mustString.Groups(1).Value)
        End If
        ' Works like the string check above; the captured field name fills {0} in the
        ' FieldMustArray template.
        Dim mustArray = Regex.Match(value, "^'([^']+)' must be an array\.$")
        If mustArray.Success Then
            ' As with FieldMustString, the default template adds a leading "Field " to the
            ' captured name.
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.FieldMustArray", "Field '{0}' must be an array."), mustArray.Groups(1).Value)
        End If
        ' Matches the whole sentence only; the bare fragment "' must contain strings only." was
        ' already handled by the exact table.
        Dim onlyStrings = Regex.Match(value, "^'([^']+)' must contain strings only\.$")
        If onlyStrings.Success Then
            ' The field name is inserted verbatim; it is a JSON key and is not translated.
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.FieldOnlyStrings", "Field '{0}' must contain strings only."), onlyStrings.Groups(1).Value)
        End If
        ' The full message ends with "'." after the name, unlike the table fragment "Too many
        ' entries in '", which matches only that exact text.
        Dim tooManyEntries = Regex.Match(value, "^Too many entries in '([^']+)'\.$")
        If tooManyEntries.Success Then
            ' Example: "Too many entries in 'words'." yields {0} = "words".
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.FieldTooMany", "Too many entries in '{0}'."), tooManyEntries.Groups(1).Value)
        End If
        ' Mirrors the dataType mismatch message thrown by AiJsonParser.Parse.
        Dim wrongType = Regex.Match(value, "^JSON dataType is '([^']+)'\. The selected type requires '([^']+)'\.$")
        ' Both names must be free of apostrophes. If either contains one, the whole message passes
        ' through in English.
        If wrongType.Success Then
            ' The found type fills {0} and the required type fills {1}, following the order in the
            ' English sentence.
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.WrongJsonType", "JSON dataType is '{0}'. The selected type requires '{1}'."), wrongType.Groups(1).Value, wrongType.Groups(2).Value)
        End If
        ' Mirrors the message from AiJsonParser.GetArray.
        Dim missingArray = Regex.Match(value, "^The '([^']+)' array is missing\.$")
        ' Example: "The 'questions' array is missing." captures "questions" as {0}.
        If missingArray.Success Then
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.MissingArray", "The '{0}' array is missing."), missingArray.Groups(1).Value)
        End If
        ' The item number is captured as digits only, so "Item -1 is not a JSON object." would not
        ' match.
        Dim rowNotObject = Regex.Match(value, "^Item (\d+) is not a JSON object\.$")
        If rowNotObject.Success Then
            ' The index is reused exactly as it appears in the message, so its numbering base is
            ' whatever the parser produced.
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.RowNotObject", "Item {0} is not a JSON object."), rowNotObject.Groups(1).Value)
        End If
        ' Mirrors the parser's per-row messages. The number is kept as captured text and is not
        ' reformatted.
        Dim studentMissingName = Regex.Match(value, "^Student (\d+) must contain a string 'name'\.$")
        ' The literal 'name' in the pattern is part of the sentence, not a capture; only the
        ' student number varies.
        If studentMissingName.Success Then
            ' Example: "Student 7 must contain a string 'name'." gives {0} = "7".
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.StudentMissingName", "Student {0} must contain a string 'name'."), studentMissingName.Groups(1).Value)
        End If
        ' Same form as the student message, with the fixed field 'text'.
        Dim questionMissingText = Regex.Match(value, "^Question (\d+) must contain a string 'text'\.$")
        If questionMissingText.Success Then
            ' The question number fills {0}, and 'text' stays literal in the template.
            Return String.Format(OMRLanguageBridge.T("FormAIImportWizard.QuestionMissingText", "Question {0} must contain a string 'text'."), questionMissingText.Groups(1).Value)
        End If
        ' No entry and no pattern matched, so the caller gets back the very same string it passed
        ' in.
        Return value
    End Function
    ''' <summary>
    ''' Walks the whole control tree depth-first. TextBox text is left alone, so typed requests and
    ''' pasted JSON are never rewritten. Only string combo items are translated.
    ''' </summary>
    Public Shared Sub Apply(target As Control)
        ' Guards the top-level call. The recursion below only passes entries from a Controls
        ' collection.
        If target Is Nothing Then Return
        ' The check is on TextBox itself, so other TextBoxBase controls such as RichTextBox or
        ' MaskedTextBox do have their text passed through T. A form's Text is its window title, so
        ' passing the form translates the title as well.
        If Not TypeOf target Is TextBox Then target.Text = T(target.Text)
        ' TryCast yields Nothing for non-combo controls, so this block runs only for ComboBox and
        ' its subclasses.
        Dim combo = TryCast(target, ComboBox)
        ' Items are changed in place, so the item count and order stay the same, and indexes kept
        ' elsewhere still point to the same entries.
        If combo IsNot Nothing Then
            ' Replacing an item can move the selection, so the earlier index is put back if it
            ' changed. An index of -1 (nothing selected) is not restored.
            Dim selectedIndex = combo.SelectedIndex
            ' An index loop is used instead of For Each because assigning to Items(index) while
            ' enumerating the collection would modify it during enumeration.
            For index = 0 To combo.Items.Count - 1
                ' Items that are not strings, such as data objects, give Nothing here and are left
                ' untouched.
                Dim item = TryCast(combo.Items(index), String)
                ' Each item goes through the same lookup as any other text, so a data-type name
                ' such as "Multiple Choice Questions" uses its exact table entry.
                If item IsNot Nothing Then combo.Items(index) = T(item)
            Next
            ' The index is restored only when it has changed, so no extra SelectedIndexChanged
            ' event is raised when the replacement left the selection where it was.
            If selectedIndex >= 0 AndAlso combo.SelectedIndex <> selectedIndex Then combo.SelectedIndex = selectedIndex
        End If
        ' ListView is handled in addition to the steps above: its own Text was already set at the
        ' top, and its child controls are still visited below.
        Dim list = TryCast(target, ListView)
        ' For other control types this test fails and their columns are not touched.
        If list IsNot Nothing Then
            ' Column headers are not child controls, so they are translated here explicitly.
            For Each column As ColumnHeader In list.Columns
                ' Header text in the table, such as "Student Name" or "Status", is matched
                ' exactly. Other header text is left as it is.
                column.Text = T(column.Text)
            Next
        End If
        ' A parent is translated before its children, so a form passed in has its title set before
        ' any of its controls.
        For Each child As Control In target.Controls
            ' A second call on the same tree passes already translated texts through T again.
            ' Texts that are neither table entries nor pattern matches come back unchanged.
            Apply(child)
        Next
    End Sub

    ''' <summary>
    ''' Both the message and the title go through T, so parser exceptions shown here are translated
    ''' by the patterns above.
    ''' </summary>
    Public Shared Function Show(message As String, title As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
        ' This overload shows the box without an owner window; the buttons and icon are passed on
        ' unchanged, so the DialogResult is the one MessageBox.Show returns.
        Return MessageBox.Show(T(message), T(title), buttons, icon)
    End Function
    ''' <summary>
    ''' Use this overload when the box should belong to a particular window; both strings are
    ''' translated the same way as in the overload above.
    ''' </summary>
    Public Shared Function Show(owner As IWin32Window, message As String, title As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
        ' The owner is handed straight to MessageBox.Show, which makes the box modal to that
        ' window.
        Return MessageBox.Show(owner, T(message), T(title), buttons, icon)
    End Function
End Class
