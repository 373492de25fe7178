' Builds the prompt text that asks an AI model for import JSON, and normalizes the bytes that come
' back. BuildFullPrompt appends fixed localized rules and a sample from BuildBlank to the user's
' request. BuildBlank pairs a serialized skeleton with mode-specific rule lines from
' BuildInstructionLines. FormatJsonForInstructions then rewrites the skeleton's keys and values
' through AiWizardLocalization.T. SchemaVersion and MaxJsonBytes are shared with AiJsonParser,
' which calls NormalizeUtf8 before parsing; no state is kept, since every member is Shared.
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Public NotInheritable Class AiPromptTemplateService
    ''' <summary>
    ''' This value is written into every template, and AiJsonParser compares the decoded
    ''' schemaVersion number against it.
    ''' </summary>
    Public Const SchemaVersion As Decimal = 1D
    ''' <summary>
    ''' 10 × 1024 × 1024 = 10,485,760 bytes, checked on the raw input before the BOM is removed or
    ''' anything is decoded.
    ''' </summary>
    Public Const MaxJsonBytes As Integer = 10 * 1024 * 1024
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Trailing whitespace of the request is trimmed so exactly one blank line precedes the rules.
    ''' The sample passes through FormatJsonForInstructions, so what the model sees is localized
    ''' text rather than strict JSON.
    ''' </summary>
    Public Shared Function BuildFullPrompt(kind As AiImportKind, request As String, usesImages As Boolean) As String
        Return If(request, String.Empty).TrimEnd() &
            Environment.NewLine &
            Environment.NewLine &
            AiWizardLocalization.T("Return valid UTF-8 JSON ONLY. No Markdown, no code fences, and no text outside JSON.") &
            Environment.NewLine &
            AiWizardLocalization.T("Use schemaVersion exactly 1 and the exact key names shown below.") &
            Environment.NewLine &
            AiWizardLocalization.T("Return as many items as requested. Do not invent missing information.") &
            Environment.NewLine &
            FormatJsonForInstructions(BuildBlank(kind, "", "", "", usesImages))
    End Function
    ''' <summary>
    ''' Three regex passes replace quoted JSON keys and string values with localized, unquoted text.
    ''' </summary>
    Private Shared Function FormatJsonForInstructions(json As String) As String
        Dim text = If(json, String.Empty)

        ' Multiline makes ^ match at each line start, so only keys that open a line are touched;
        ' for example "schemaVersion": 1, becomes T(schemaVersion): 1, with the key quotes gone.
        text = Regex.Replace(
            text,
            "^(\s*)""([^""]+)"":",
            Function(match)
                Return $"{match.Groups(1).Value}{AiWizardLocalization.T(match.Groups(2).Value)}:"
            End Function,
            RegexOptions.Multiline
        )

        ' Runs after the key pass, so any remaining : "value" loses its quotes and is localized,
        ' while numbers such as schemaVersion's 1 are left alone.
        text = Regex.Replace(
            text,
            ":\s*""([^""]+)""",
            Function(match)
                Return $": {AiWizardLocalization.T(match.Groups(1).Value)}"
            End Function
        )

        ' The lookbehind only matches a string that directly follows '[' with no whitespace
        ' between them.
        text = Regex.Replace(
            text,
            "(?<=\[)""([^""]+)""",
            Function(match)
                Return AiWizardLocalization.T(match.Groups(1).Value)
            End Function
        )

        Return text
    End Function
    Public Shared Function BuildBlank(kind As AiImportKind, schoolName As String, gradeName As String, classSection As String, usesImages As Boolean) As String
        Dim root As New Dictionary(Of String, Object)
        ' CDec keeps the value a Decimal, which is serialized as the number 1.
        root("schemaVersion") = CDec(SchemaVersion)
        root("dataType") = kind.JsonValue()
        ' Students get two sample name objects and bare JSON with no rule lines in front; other
        ' kinds get only schemaVersion and dataType, preceded by their rule lines.
        If kind = AiImportKind.Students Then
            root("students") = New Object() {
                New Dictionary(Of String, Object) From {
                    {"name", "Art_School_Ek_Architectural_School_Ek"}
                },
                New Dictionary(Of String, Object) From {
                    {"name", "Art_School_do_Architectural_School_2"}
                }
            }
            Return JsonSerializer.Serialize(root, New JsonSerializerOptions With {.WriteIndented = True, .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
        End If
        ' GetInstructions already ends with a CRLF and one more is added here, so a blank line
        ' separates the rules from the JSON.
        Return GetInstructions(kind, usesImages) & vbCrLf & JsonSerializer.Serialize(root, New JsonSerializerOptions With {.WriteIndented = True, .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
    End Function
    Private Shared Function GetInstructions(kind As AiImportKind, usesImages As Boolean) As String
        ' Every path of BuildInstructionLines returns at least two entries, so Aggregate without a
        ' seed always has input; each line is localized before the lines are joined with CRLF.
        Return BuildInstructionLines(kind, usesImages).
         Select(Function(line) AiWizardLocalization.T(line)).
         Aggregate(Function(first, second) first & vbCrLf & second) & vbCrLf
    End Function

    Private Shared Function BuildInstructionLines(kind As AiImportKind, usesImages As Boolean) As String()
        ' Student mode returns its own complete list and skips the shared source and accuracy
        ' lines.
        If kind = AiImportKind.Students Then
            Return New String() {
                "STUDENT NAMES MODE: ATTACHED IMAGES ARE REQUIRED.",
                "Read only student NAMES visible in the attached images, across all pages.",
                "Copy names exactly as written, preserving Arabic and other characters and the source order.",
                "Never guess, translate, normalize, correct unusual names, or manufacture a student.",
                "Do not include identity numbers, school names, grades, phone numbers or any other personal information.",
                "If no images were attached or names cannot be read, return students: [] instead of inventing names."
            }
        End If

        Dim lines As New List(Of String)()

        ' True/false gets its own rule set and returns before the generic lines below.
        If kind = AiImportKind.TrueFalse Then
            If usesImages Then
                lines.Add("TRUE/FALSE MODE WITH IMAGES: Use the attached textbook photos as your factual source.")
                lines.Add("Generate true/false questions only from those attached pages. Do not invent unsupported textbook facts; omit any question you cannot verify.")
            Else
                lines.Add("TRUE/FALSE MODE WITHOUT IMAGES: Generate questions from the user's requested topic.")
            End If

            ' This empty entry is placed between the mode lines and the shared true/false rules.
            lines.Add("")
            lines.Add("Do not claim verified alignment with a particular official textbook unless it has been supplied or verified.")
            lines.Add("Every question must be a single declarative statement, not a question ending with '?'.")
            ' Matches AiJsonParser, which treats only a JSON true as a true answer.
            lines.Add("'correctAnswer' MUST be a JSON boolean true or false (NOT strings, 1/0, or Arabic words).")
            lines.Add("Check each answer for factual accuracy. Avoid ambiguous or misleading statements.")

            Return lines.ToArray()
        End If

        ' The remaining kinds share a source line chosen by usesImages, plus the accuracy line,
        ' then one kind-specific line.
        If usesImages Then
            lines.Add("Use attached images/textbook pages as the source. Do not invent unsupported facts.")
        Else
            lines.Add("Generate questions for the user-supplied subject/topic without claiming a verified textbook source.")
        End If

        lines.Add("All question text and all answer options MUST have correct, checked answers. Teacher approval is required.")

        ' No Case for Students or TrueFalse is needed because both returned above; an unlisted
        ' kind gets only the two shared lines.
        Select Case kind
            Case AiImportKind.MultipleChoice
                lines.Add("Each question has options [{code,text}] (2-8 distinct options) and one correctAnswer equal to an option code.")
            Case AiImportKind.Matching
                lines.Add("Each question has at least two pairs [{left,right}]. Each left/right pair defines the correct connection. Never omit the mapping.")
            Case AiImportKind.FillBlank
                lines.Add("Each question is ONE paragraph with ONE missing word. Use _____ in text and provide correctAnswer as a single word. Do NOT generate separate options per paragraph. The teacher builds the shared word pool from selected paragraphs; JSON never creates final questions.")
            Case AiImportKind.WordBank
                lines.Add("Each question has words (2-30 distinct words) and correctAnswer which MUST exactly match one listed word.")
        End Select

        Return lines.ToArray()
    End Function

    ''' <summary>
    ''' Returns BOM-free UTF-8 bytes, or an empty array when the input is not valid UTF-8. The size
    ''' check sits outside the Try, so oversized input still throws to the caller.
    ''' </summary>
    Public Shared Function NormalizeUtf8(value As Byte()) As Byte()
        Dim bytes = If(value, Array.Empty(Of Byte)())
        If bytes.Length > MaxJsonBytes Then Throw New ArgumentOutOfRangeException(NameOf(value))
        Dim offset As Integer
        ' EF BB BF is the UTF-8 byte order mark; skipping it keeps it out of the re-encoded
        ' output.
        If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then offset = 3
        ' Passing True for throwOnInvalidBytes makes malformed sequences throw instead of becoming
        ' U+FFFD, and the Catch turns that failure into an empty result.
        Dim utf8Decoder As System.Text.Decoder = New UTF8Encoding(False, True).GetDecoder()
        Try
            Dim decodedLength = utf8Decoder.GetCharCount(bytes, offset, bytes.Length - offset, True)
            ' When zero characters are decoded this declares chars(-1), which is an empty array,
            ' so empty or BOM-only input yields empty bytes.
            Dim chars(decodedLength - 1) As Char
            utf8Decoder.GetChars(bytes, offset, bytes.Length - offset, chars, 0, True)
            ' Re-encoding the decoded string produces a new array without the BOM.
            Return System.Text.Encoding.UTF8.GetBytes(New String(chars))
        Catch
            Return Array.Empty(Of Byte)()
        End Try
    End Function
End Class
