/*
 * Syntax-colours a rich text box as the user types a formula, using annotations from the parser
 * that ParserProvider supplies. On each text change OnTextChanged asks the parser to annotate the
 * whole text, then maps every annotation to a colour through ColorizeAnnotation. It recolours the
 * matching character range and puts the user's selection back. ColorizeAnnotation shares a stack
 * of function colours with the loop, so a function's parentheses and commas match its name.
 * Formula pairs the current text with the delegate the parser builds from it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using BRINENOR.FormulaMaster;
using BRINENOR.GK3.Interface;
using Color = System.Drawing.Color;

namespace BRINENOR.GK3.Controls
{
	[SuppressUnmanagedCodeSecurity]
	public class FormulaBox : RichTextBox
	{
		public FormulaBox()
		{
			Multiline = true;
			AcceptsTab = true;
		}

		/// <summary>
		/// Set only while OnTextChanged recolours, so any TextChanged raised in that time returns
		/// at once instead of recolouring again.
		/// </summary>
		bool _suppressTextChanged;
		private IParserProvider _parserProvider;
		private readonly IColorScheme _colorScheme = new DefaultColorScheme();

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IParserProvider ParserProvider
		{
			get { return _parserProvider; }
			set
			{
				_parserProvider = value;
				// Re-runs colouring at once, so existing text is coloured with the new parser.
				OnTextChanged(EventArgs.Empty);
			}
		}

		public KeyValuePair<string, Func<double>> Formula
		{
			get
			{
				// Needs ParserProvider to be set, since the provider is read without a null check.
				return new KeyValuePair<string, Func<double>>(Text,_parserProvider.Parser.Parse(Text));
			}
		}

		private Color ColorizeAnnotation(Annotation annotation, Stack<Color> functionColorStack, ref Color lastArgumentNameColor)
		{
			Color color = Color.White;
			switch (annotation.ExpectedToken)
			{
				// Names in function position push a colour that later function parentheses and
				// commas of the same call reuse; token types not listed here fall through to white
				// without a push.
				case TokenType.Function:
					if (annotation.IsUnknownIdentifier)
					{
						functionColorStack.Push(_colorScheme.UnknownFunctionName);
						return _colorScheme.UnknownFunctionName;
					}
					
					switch (annotation.TokenType)
					{	
							
						case TokenType.Namespace:
							functionColorStack.Push(_colorScheme.Namespace);
							return _colorScheme.Namespace;
						case TokenType.Function:
							
							// A non-null, non-empty MissingArguments picks the missing-arguments
							// colour over the plain function colour.
							Color funcColor = annotation.MissingArguments != null && annotation.MissingArguments.Any() ? _colorScheme.FunctionNameMissingArguments : _colorScheme.FunctionName;
							functionColorStack.Push(funcColor);
							return funcColor;
						case TokenType.Variable:
							functionColorStack.Push(_colorScheme.VariableName);
							return _colorScheme.VariableName;
					}
					return color;
                case TokenType.Variable:
					
					if (annotation.IsUnknownIdentifier)
					{
						return _colorScheme.UnknownVariableName;
					}

					switch (annotation.TokenType)
					{
						case TokenType.Namespace:
							return _colorScheme.Namespace;
						case TokenType.Function:
							return _colorScheme.FunctionName;
						case TokenType.Variable:
							return _colorScheme.VariableName;
						default:
							return color;
					}
					
				default:
					switch (annotation.TokenType)
					{
						case TokenType.Argument:
							Color argColor;
							// The checks run in order, so duplicate wins over unknown, unknown
							// over required, and required over optional; the result is kept so the
							// next parameter separator gets the same colour.
							if (annotation.IsDuplicateArgument)
							{
								argColor = _colorScheme.DuplicateArgumentName;
							}
							else if (annotation.IsUnknownIdentifier)
							{
								argColor = _colorScheme.UnknownArgumentName;
							}
							else if (annotation.IsArgumentRequired)
							{
								argColor = _colorScheme.RequiredArgumentName;
							}
							else
							{
								argColor = _colorScheme.OptionalArgumentName;
							}
							lastArgumentNameColor = argColor;
							return lastArgumentNameColor;
						case TokenType.Comma:
							// A comma takes the colour of the innermost open function, or white
							// outside any call.
							if (functionColorStack.Count == 0) return color;
							return functionColorStack.Peek();
						case TokenType.Literal:
							return _colorScheme.Literal;
						case TokenType.ParameterSeparator:
							return lastArgumentNameColor;
						case TokenType.Operator:
							return _colorScheme.Operator;
						case TokenType.Parenthesis:
							if (annotation.IsForFunction)
							{
								// Right parentheses pop and left ones only peek, so the stack
								// follows nesting; for f(g(1)) f pushes F, '(' shows F, g pushes
								// G, '(' shows G, then ')' pops G and ')' pops F.
								if (annotation.IsRightParenthesis)
								{
									if (functionColorStack.Count == 0) return color;

									return functionColorStack.Pop();
								}
								else
								{
									// A function's left parenthesis with nothing on the stack
									// shows gray; an unmatched right one shows white.
									if (functionColorStack.Count == 0) return Color.Gray;
									return functionColorStack.Peek();
								}
							}
							else
							{
								return _colorScheme.Parenthesis;
							}
						case TokenType.Namespace:
							return _colorScheme.Namespace;
						case TokenType.LocalName:
							return _colorScheme.LocalName;
						default:
							return Color.Black;
					}
			}
		}

		public interface IColorScheme
		{
			Color DuplicateArgumentName { get; }
			Color UnknownArgumentName { get; }
			Color RequiredArgumentName { get; }
			Color OptionalArgumentName { get; }
			Color FunctionName { get; }
			Color FunctionNameMissingArguments { get; }
			Color UnknownFunctionName { get; }
			Color Parenthesis { get; }
			Color Operator { get; }
			Color VariableName { get; }
			Color UnknownVariableName { get; }
			Color LocalName { get; }
			Color Literal { get; }
			Color Namespace { get; }
			
		}

		public class DefaultColorScheme : IColorScheme
		{
			public Color DuplicateArgumentName { get { return Color.BlueViolet; } }
			public Color UnknownArgumentName { get { return Color.BurlyWood; } }
			public Color RequiredArgumentName { get { return Color.Chartreuse; } }
			public Color OptionalArgumentName { get { return Color.Coral; } }
			public Color FunctionName { get { return Color.DarkViolet; } }
			public Color FunctionNameMissingArguments { get { return Color.Cyan; } }
			public Color UnknownFunctionName { get { return Color.DarkCyan; } }
			public Color Parenthesis { get { return Color.DarkKhaki; } }
			public Color Operator { get { return Color.DarkOliveGreen; } }
			public Color VariableName { get { return Color.DarkRed; } }
			public Color UnknownVariableName { get { return Color.DarkSlateBlue; } }
			public Color LocalName { get { return Color.BurlyWood; } }
			public Color Literal { get { return Color.DarkTurquoise; } }
			public Color Namespace { get { return Color.Gainsboro; } }
		}

		/// <summary>
		/// Setting Text in code also calls OnTextChanged, so assigned text is coloured the same way
		/// as typed text.
		/// </summary>
		public override string Text
		{
			get
			{
				return base.Text;
			}
			set
			{
				base.Text = value;
				OnTextChanged(EventArgs.Empty);
			}
		}

		protected override void OnTextChanged(EventArgs e)
		{
			// Returns before even raising the base event while recolouring is in progress.
			if (_suppressTextChanged) return;
			
			base.OnTextChanged(e);
			
			// Without a parser the event is still raised, but the text keeps its current colours.
			if (_parserProvider == null || _parserProvider.Parser == null) return;

			IEnumerable<Annotation> results = _parserProvider.Parser.Annotate(Text);

			// Saved here and restored after the loop, since SelectAll and Select move the caret
			// and selection.
			int selStart = SelectionStart;
			int selLength = SelectionLength;
			_suppressTextChanged = true;
			User32.SuspendDrawing(this);
			SelectAll();
			// Everything is blackened first, so text no annotation covers ends up black.
			SelectionColor = Color.Black;
			if (results != null)
			{



				// Annotations give line and column, so absolute offsets of line starts are built,
				// adding one for each separator; for "ab\ncd" the starts are 0 and 3.
				string[] lines = Text.Split(new[] {'\n'});
				KeyValuePair<string, int>[] linestarts = new KeyValuePair<string, int>[lines.Length];
				{
					int streamIndex = 0;

					for (int i = 0, n = lines.Length; i < n; i++)
					{
						string line = lines[i];
						linestarts[i] = new KeyValuePair<string, int>(line, streamIndex);

						streamIndex += line.Length + 1;
					}
				}

				var funcColorStack = new Stack<Color>();
				Color lastArgumentNameColor = new Color();
				foreach (Annotation annotation in results)
				{
					Color newColor = ColorizeAnnotation(annotation,funcColorStack, ref lastArgumentNameColor);
					var start = linestarts[annotation.Start.Line].Value + annotation.Start.Column;
					var end = linestarts[annotation.Start.Line].Value + annotation.Start.Column + annotation.Length;
					Select(start,end-start);
					SelectionColor = newColor;
				}

			}
			Select(selStart, selLength);
			// The undo buffer is cleared after every recolour, so undo cannot step back over it.
			ClearUndo();
			User32.ResumeDrawing(this, true);
			_suppressTextChanged = false;
		}
	}
}
