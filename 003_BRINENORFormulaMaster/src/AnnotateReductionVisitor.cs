using System;
using System.Reflection;
using System.Linq;
using System.Collections.Generic;
using GOLD;
using BRINENOR.FormulaMasterUtil;

namespace BRINENOR.FormulaMaster
{
	/// <summary>
	/// Generates syntax highlighting and error reporting information.
	/// </summary>
	class AnnotateReductionVisitor : IReductionVisitor<AnnotationNode>
	{
		readonly Parser _owner;

		public AnnotateReductionVisitor(Parser owner)
		{
			_owner = owner;
		}

		public AnnotationNode ProcessTernary(Reduction r)
		{
			// The conditional operator's two symbols at indexes 1 and 3 are each assumed to be one
			// character long.
			return new AnnotationNode(
				r.GetAnnotationNode(0),
				new AnnotationNode(new Annotation()
				{
					TokenType = TokenType.Operator,
					Start = ((Token)r[1]).Position(),
					Length = 1
				}),
				r.GetAnnotationNode(2),
				new AnnotationNode(new Annotation()
				{
					TokenType = TokenType.Operator,
					Start = ((Token)r[3]).Position(),
					Length = 1
				}),
				r.GetAnnotationNode(4));
		}

		public AnnotationNode ProcessBinaryLogical(Reduction r)
		{
			return ProcessBinary(r);
		}

		public AnnotationNode ProcessBinaryComparison(Reduction r)
		{
			return ProcessBinary(r);
		}

		public AnnotationNode ProcessBinaryArithmetic(Reduction r)
		{
			return ProcessBinary(r);
		}

		AnnotationNode ProcessBinary(Reduction r)
		{
			return new AnnotationNode(
				r.GetAnnotationNode(0),
				new AnnotationNode(new Annotation()
				{
					TokenType = TokenType.Operator,
					Start = ((Token)r[1]).Position(),
					// NOTE:  We calculate the Length of the operator, because
					//        the token may be something like "and".  The start
					//        position is used as a unique identifier, so we 
					//        cannot specify a distinct Length value, which 
					//        would mess up the text highlighting.
					Length = ((string)((Token)r[1]).Data).Length
				}),
				r.GetAnnotationNode(2));
		}

		public AnnotationNode ProcessUnary(Reduction r)
		{
			switch ((ProductionIndex)r.Parent.TableIndex())
			{
				// Only a parenthesised sub-expression gets bracket annotations; every other unary
				// production is taken to be a one-character operator followed by its operand.
				case ProductionIndex.Primaryexp_Lparan_Rparan:
					return new AnnotationNode(
						new Annotation()
						{
							TokenType = TokenType.Parenthesis,
							IsRightParenthesis = false,
							Start = ((Token)r[0]).Position(),
							Length = 1
						},
						r.GetAnnotationNode(1),
						new Annotation()
						{
							TokenType = TokenType.Parenthesis,
							IsRightParenthesis = true,
							Start = ((Token)r[2]).Position(),
							Length = 1
						});

				// The operator length is fixed at 1 here, unlike binary operators, so a
				// multi-character unary operator would be highlighted only partly.
				default:
					return new AnnotationNode(
						new Annotation()
						{
							TokenType = TokenType.Operator,
							Start = ((Token)r[0]).Position(),
							Length = 1
						},
						r.GetAnnotationNode(1));
			}
		}

		public AnnotationNode ProcessLiteral(Reduction r)
		{
			return new AnnotationNode(
				new Annotation()
				{
					TokenType = TokenType.Literal,
					Start = ((Token)r[0]).Position(),
					Length = ((string)((Token)r[0]).Data).Length
				});
		}

		public AnnotationNode ProcessVariable(Reduction r)
		{
			// Determine the token type of the resolved symbol
			var symbolNames = ProcessQualifiedIdentifier((Reduction)((Token)r[0]).Data);
			var resolved = _owner.ResolveSymbol(symbolNames);
			// The nested conditional throws for any TreeNodeType other than Namespace, Function or
			// Variable, so adding a node type requires extending this mapping.
			var resolvedTokenType = resolved == null ? TokenType.Unknown : 
				resolved.Type == TreeNodeType.Namespace ? TokenType.Namespace :
				resolved.Type == TreeNodeType.Function ? TokenType.FunctionName : 
				resolved.Type == TreeNodeType.Variable ? TokenType.VariableName : 
				throw new Exception("Resolved symbol's Type getter returned an invalid value");
			var isUnresolved = resolvedTokenType == TokenType.Unknown;
			// An unresolved name is also disallowed, because Unknown differs from VariableName;
			// only a name resolving to a variable is accepted here.
			var isDisallowed = resolvedTokenType != TokenType.VariableName;

			// Handle qualified name
			var list = new List<Annotation>();
			var r2 = (Reduction)((Token)r[0]).Data;
			// Walks the right-recursive qualified identifier chain: each dotted reduction holds
			// the segment at index 0, the period at 1 and the rest of the chain at 2, so the loop
			// stops on the final plain identifier, which r2 then holds.
			for (; r2.Parent.TableIndex() == (int)ProductionIndex.Qualifiedidentifier_Dot; r2 = (Reduction)((Token)r2[2]).Data)
			{
				list.AddRange(new[]
				{
					new Annotation()
					{
						// Every segment of a dotted name gets the token type of the whole resolved
						// symbol, so for a.b.c all three segments are coloured alike and flagged
						// alike when resolution fails.
						TokenType = resolvedTokenType,
						Start = ((Token)r2[0]).Position(),
						Length = ((string)((Token)r2[0]).Data).Length,
						IsUnknownIdentifier = isUnresolved,
						IsUnexpectedIdentifier = isDisallowed
					},
					new Annotation()
					{
						TokenType = TokenType.Period,
						Start = ((Token)r2[1]).Position(),
						Length = 1
					}
				});
			}

			// Handle identifier
			list.Add(new Annotation()
			{
				TokenType = resolvedTokenType,
				Start = ((Token)r2[0]).Position(),
				Length = ((string)((Token)r2[0]).Data).Length,
				IsUnknownIdentifier = isUnresolved,
				IsUnexpectedIdentifier = isDisallowed,
				ExpectedToken = TokenType.VariableName
			});

			// Return annotation
			return new AnnotationNode(
				list
					.Select(x => new AnnotationNode(x))
					.ToArray());
		}

		/// <summary>
		/// Converts a tree of qualified identifier nodes into a string array
		/// of identifiers.
		/// </summary>
		string[] ProcessQualifiedIdentifier(Reduction r)
		{
			var r2 = r;
			var list = new List<string>();
			while (true)
			{
				// The list is built head first, so for a.b.c the result is { "a", "b", "c" }; a
				// plain identifier gives a single-element array.
				list.Add((string)((Token)r2[0]).Data);
				if (r2.Parent.TableIndex() != (int)ProductionIndex.Qualifiedidentifier_Dot)
					break;
				r2 = (Reduction)((Token)r2[2]).Data;
			}
			return list.ToArray();
		}

		public AnnotationNode ProcessFunction(Reduction r)
		{
			// Left parenthesis
			var leftParenthesis = new AnnotationNode(
				new Annotation()
				{
					TokenType = TokenType.Parenthesis,
					IsRightParenthesis = false,
					IsForFunction = true,
					Start = ((Token)r[1]).Position(),
					Length = 1
				});

			// Right parenthesis
			var rightParenthesis = new AnnotationNode(
				new Annotation()
				{
					TokenType = TokenType.Parenthesis,
					IsRightParenthesis = true,
					IsForFunction = true,
					Start = ((Token)r[3]).Position(),
					Length = 1
				});

			//
			// Function name
			//

			// Resolve function being called
			IFunction function = null;
			// The name is resolved from its joined segments; for a.b.c the resolver receives {
			// "a", "b", "c" } in source order.
			var symbolNames = ProcessQualifiedIdentifier((Reduction)((Token)r[0]).Data);
			var resolved = _owner.ResolveSymbol(symbolNames);
			function = resolved == null ? null : resolved.Value as IFunction;

			// Determine the token type of the resolved symbol
			var resolvedTokenType = resolved == null ? TokenType.Unknown : 
				resolved.Type == TreeNodeType.Namespace ? TokenType.Namespace :
				resolved.Type == TreeNodeType.Function ? TokenType.FunctionName : 
				resolved.Type == TreeNodeType.Variable ? TokenType.VariableName : 
				throw new Exception("Resolved symbol's Type getter returned an invalid value");
			var isUnresolved = resolvedTokenType == TokenType.Unknown;
			// As with variables, anything that is not a function, including an unresolved name, is
			// marked unexpected at a call site.
			var isDisallowed = resolvedTokenType != TokenType.FunctionName;

			// Handle qualified name
			var list = new List<Annotation>();
			var r2 = (Reduction)((Token)r[0]).Data;
			for (; r2.Parent.TableIndex() == (int)ProductionIndex.Qualifiedidentifier_Dot; r2 = (Reduction)((Token)r2[2]).Data)
			{
				list.AddRange(new[]
				{
					new Annotation()
					{
						TokenType = resolvedTokenType,
						Start = ((Token)r2[0]).Position(),
						Length = ((string)((Token)r2[0]).Data).Length,
						IsUnknownIdentifier = isUnresolved,
						IsUnexpectedIdentifier = isDisallowed
					},
					new Annotation()
					{
						TokenType = TokenType.Period,
						Start = ((Token)r2[1]).Position(),
						Length = 1
					}
				});
			}

			// Handle identifier
			list.Add(new Annotation()
			{
				TokenType = resolvedTokenType,
				Start = ((Token)r2[0]).Position(),
				Length = ((string)((Token)r2[0]).Data).Length,
				IsUnknownIdentifier = isUnresolved,
				IsUnexpectedIdentifier = isDisallowed,
				ExpectedToken = TokenType.FunctionName
			});

			// Return annotation
			var functionName = new AnnotationNode(list
				.Select(x => new AnnotationNode(x))
				.ToArray());

			//
			// Perform initial calculations for error detection
			//

			// Get list of arguments passed to the function as the function
			// call is being made
			var args = r.GetTag<ArgList<AnnotationNode>>(2);

			// * Determine whether the resolved symbol is a function

			var parameters = new ParameterInfo[] { };
			if (function == null)
			{
				// Make all arguments marked as containing unknown identifiers
				// because the symbol could not be resolved
				foreach (var arg in args.NamedArguments)
					arg.Value.Nodes.First().Value.IsUnknownIdentifier = true;
			}
			else
			{
				// * Determine return type of function

				// Get return type
				var obj = function.Context;
				// Only methods that return double and take only non-out double parameters are
				// accepted; any other signature throws instead of producing an annotation.
				var method = function.Method;
				if (method == null) throw new Exception("Implementation of property IFunction.Method returned null");

				// Validate return value of function
				if (method.ReturnType != typeof(double))
					throw new Exception("Invalid return type: Return type must be \"double\" for \"" + ((object)function).GetType() + ".Evaluate\"");

				// Get parameters
				parameters = method.GetParameters();

				// * Validate arguments

				// ** Verify parameter types
				if (parameters.Any(p => p.ParameterType != typeof(double) || p.IsOut))
					throw new Exception("Invalid parameter definition: Parameter definition must match pattern ([double[, [...,] double]])");
			}

			// Get positional arguments
			var positionalArgs = args.PositionalArguments.ToList();

			//
			// Get references to parameters
			//

			// Get set of parameters used for positional arguments
			var unnamedParameters = parameters.Take(positionalArgs.Count);

			// Get set of parameters not used by positional arguments
			var namedParameters = parameters.Skip(positionalArgs.Count);

			// Check for missing required arguments
			var missingArguments = namedParameters
				.Where(p =>
					!p.IsOptional &&
					args.NamedArguments.All(x => x.Key != p.Name));
			// The missing names are attached to the last annotation of the function name, which is
			// the final identifier segment, so the error mark sits on the name actually being
			// called.
			if (missingArguments.Any())
				((IEnumerable<Annotation>)functionName).Last().MissingArguments = missingArguments.Select(x => x.Name);

			// Check for duplicate arguments
			foreach (var a in args.NamedArguments
				.Where(a => unnamedParameters.Any(p => a.Key == p.Name)))
			{
				// * The named argument is associated with a positional argument,
				//   so highlight the named argument as a duplicate
				a.Value.Nodes.First(x => x.Value.TokenType == TokenType.ArgumentName).Value.IsDuplicateArgument = true;
			}

			// Check for invalid argument names
			foreach (var a in args.NamedArguments
				.Where(a => !namedParameters.Any(p => a.Key == p.Name)))
			{
				// A named argument that matches a parameter already filled positionally fails this
				// test as well, so a duplicate is marked both duplicate and unknown.
				a.Value.Nodes.First(x => x.Value.TokenType == TokenType.ArgumentName).Value.IsUnknownIdentifier = true;
			}

			// Check for required arguments
			foreach (var a in args.NamedArguments
				.Select(arg => new { arg, param = parameters.FirstOrDefault(c => c.Name == arg.Key) })
				.Where(a => a.param != null && !a.param.IsOptional))
			{
				// This flags named arguments bound to non-optional parameters; it is independent
				// of the duplicate and unknown checks above.
				a.arg.Value.Nodes.First(x => x.Value.TokenType == TokenType.ArgumentName).Value.IsArgumentRequired = true;
			}

			//
			// Merge the arguments node
			//
			var argsNode = r.GetTag<ArgList<AnnotationNode>>(2);
			// Positional arguments are emitted before all named ones, regardless of their order in
			// the source text.
			var arguments = new AnnotationNode(
				argsNode.PositionalArguments
					.Concat(argsNode.NamedArguments.Select(x => x.Value))
					.ToArray());

			//
			// Complete
			//
			return new AnnotationNode(functionName, leftParenthesis, arguments, rightParenthesis);
		}

		public AnnotationNode ProcessNamedArgument(Reduction r)
		{
			return new AnnotationNode(
				new AnnotationNode(new Annotation()
				{
					TokenType = TokenType.ArgumentName,
					Start = ((Token)r[0]).Position(),
					Length = ((string)((Token)r[0]).Data).Length
				}),
				new AnnotationNode(new Annotation()
				{
					TokenType = TokenType.ArgumentColon,
					Start = ((Token)r[1]).Position(),
					Length = 1
				}),
				r.GetAnnotationNode(2));
		}

		public void PrependComma(Token token, AnnotationNode item)
		{
			// The comma is inserted at the front so the separator precedes its argument in the
			// annotation order, matching the text.
			item.Nodes.Insert(0, new AnnotationNode(new Annotation()
				{
					TokenType = TokenType.Comma,
					IsForFunction = true,
					Start = token.Position(),
					Length = 1
				}));
		}

		public AnnotationNode ProcessLocal(Reduction r)
		{
			return new AnnotationNode(new Annotation()
				{
					TokenType = TokenType.LocalName,
					Start = ((Token)r[0]).Position(),
					Length = ((string)((Token)r[0]).Data).Length
				});
		}

		public AnnotationNode ProcessLocalAssignment(Reduction r)
		{
			var name = (string)((Token)r[0]).Data;
			// Children follow source order: name, operator, value, semicolon, then the rest of the
			// formula at index 4.
			return new AnnotationNode(
				new AnnotationNode(new Annotation()
				{
					TokenType = TokenType.LocalName,
					Start = ((Token)r[0]).Position(),
					Length = name.Length
				}),
				new AnnotationNode(new Annotation()
				{
					TokenType = TokenType.Operator,
					Start = ((Token)r[1]).Position(),
					Length = ((string)((Token)r[1]).Data).Length
				}),
				r.GetAnnotationNode(2),
				new AnnotationNode(new Annotation()
				{
					TokenType = TokenType.Semicolon,
					Start = ((Token)r[3]).Position(),
					Length = 1
				}),
				r.GetAnnotationNode(4)
			);
		}

		/// <summary>
		/// The tree is already complete after the root reduction, so no post-processing is applied.
		/// </summary>
		public AnnotationNode Finish(AnnotationNode intermediateValue)
		{
			return intermediateValue;
		}
	}

	/// <summary>
	/// Provides a specialized dictionary for containing named arguments when
	/// calling a function.
	/// </summary>
	class ArgList<T>
	{
		public ArgList()
			: this(null, null)
		{
		}

		public ArgList(IEnumerable<T> positionalArguments, IEnumerable<KeyValuePair<string, T>> namedArguments)
		{
			// Null inputs become empty arrays so callers can enumerate both properties without
			// null checks.
			PositionalArguments = positionalArguments ?? new T[] { };
			NamedArguments = namedArguments ?? new KeyValuePair<string, T>[] { };
		}

		public IEnumerable<T> PositionalArguments { get; private set; }

		public IEnumerable<KeyValuePair<string, T>> NamedArguments { get; private set; }
	}
}
