/*
 * Parses formula text with one GOLD parser engine, shared by every instance and loaded once from
 * an embedded compiled grammar. A reduction visitor turns the grammar reductions into either an
 * expression, compiled to a double-returning delegate, or annotations. Names are looked up through
 * a list of modules, the built-in symbols first, which can be searched in order or merged into one
 * tree. Any parse failure is recorded in Error and the call returns null, and a static lock lets
 * only one thread use the shared engine at a time.
 */
namespace BRINENOR.FormulaMaster
{
	using System;
	using System.Linq;
	using System.Collections.Generic;
	using System.Linq.Expressions;
	using System.IO;
	using GOLD;
	using TreeNode = BRINENOR.FormulaMasterUtil.TreeNode;
	using ITreeNode = BRINENOR.FormulaMasterUtil.ITreeNode;
	using TreeNodeType = BRINENOR.FormulaMasterUtil.TreeNodeType;
	using IModule = BRINENOR.FormulaMasterUtil.IModule;
	using Enumerable = System.Linq.Enumerable;

	/// <summary>
	/// Parser class to parse formulas.
	/// </summary>
	public class Parser
	{
		public enum ErrorType
		{
			Lexical,
			Syntax,
			Semantic,
			Internal
		}

		/// <summary>
		/// The constructor without a position is used for internal failures and leaves Line and
		/// Column at 0.
		/// </summary>
		public class ParseError
		{
			public ErrorType Type { get; private set; }
			public string Message { get; private set; }
			public int Line { get; private set; }
			public int Column { get; private set; }

			public ParseError(ErrorType type)
			{
				Type = type;
				Message = "Internal Error";
			}

			public ParseError(ErrorType type, Position position, string message)
			{
				if (position == null) throw new ArgumentNullException("position");
				if (message == null) throw new ArgumentNullException("message");

				Type = type;
				Message = message;
				Line = position.Line;
				Column = position.Column;
			}
		}

		/// <summary>
		/// The engine keeps the state of the formula currently open, so it is only used inside a
		/// lock on s_parser_lock.
		/// </summary>
		private static readonly GOLD.Parser s_parser;
		private static readonly Object s_parser_lock;

		public ParseError Error { get; private set; }

		static Parser()
		{
			s_parser = new GOLD.Parser();
			s_parser_lock = new Object();
			// If the tables fail to load, the static constructor throws, and every later use of
			// Parser then throws TypeInitializationException.
			if (!s_parser.LoadTables(new BinaryReader(new MemoryStream(Properties.Resources.formula)))) // load GOLD compiled grammar (*.egt)
				throw new Exception("Failed to load EGT for formula parser");
		}

		public Parser( )
		{
			// Built-in symbols go first, so ResolveSymbol finds them before a same-named path in a
			// module added later.
			AddModule(new BuiltInSymbols());
		}

		private readonly List<IModule> _modules = new List<IModule>();

		public void AddModule(IModule module)
		{
			if(module == null) throw new ArgumentNullException("module");
			_modules.Add(module);
		}

		public bool RemoveModule(IModule module)
		{
			if(module == null) throw new ArgumentNullException("module");
			return _modules.Remove(module);
		}

		public ITreeNode GetMergedTree()
		{
			var tree = new TreeNode();
			foreach(var module in _modules)
				Merge(module.Root, tree);
			return tree;
		}

		private void Merge(IEnumerable<KeyValuePair<string, ITreeNode>> node, TreeNode outputTree)
		{
			Merge(node, new Stack<string>(), outputTree);
		}

		/// <summary>
		/// Walks a module tree depth first; ancestry holds the keys from the root down to the
		/// current node. A node with no children is treated as a leaf and copied under the same
		/// path, even if it is an empty branch.
		/// </summary>
		private void Merge(IEnumerable<KeyValuePair<string, ITreeNode>> node, Stack<string> ancestry, TreeNode outputTree)
		{
			foreach(var child in node)
			{
				if(child.Value.Count == 0)
				{
					// A Stack enumerates from the top down, so Reverse restores root-first order.
					// For a path a, b, c, the stack yields b, a, and the reversed a, b puts leaf c
					// at a/b/c.
					var parent = GetOrAddAncestry(outputTree, ancestry.Reverse());
					// If an earlier module already put a non-branch node on this path, the leaf is
					// dropped.
					if(parent.Type != TreeNodeType.Branch)
						continue;

					parent.GetOrAdd(child.Key, child.Value);
				}
				else
				{
					ancestry.Push(child.Key);
					Merge(child.Value, ancestry, outputTree);
					ancestry.Pop();
				}
			}
		}

		private TreeNode GetOrAddAncestry(TreeNode target, IEnumerable<string> ancestry)
		{
			// Creates each missing path segment as an empty TreeNode and descends into it.
			return ancestry.Aggregate(target, (t1, ancestor) => (TreeNode)t1.GetOrAdd(ancestor, _ => new TreeNode()));
		}

		/// <summary>
		/// The first module whose tree contains the whole path wins. An empty array returns the
		/// first module's root.
		/// </summary>
		public ITreeNode ResolveSymbol(string[] qualifiedIdentifier)
		{
			if(qualifiedIdentifier == null) throw new ArgumentNullException("qualifiedIdentifier");
			if(qualifiedIdentifier.Contains(null)) throw new ArgumentException("qualifiedIdentifier may not contain null", "qualifiedIdentifier");

			foreach(var module in _modules)
			{
				var node = module.Root;
				foreach(string name in qualifiedIdentifier)
				{
					ITreeNode subnode;
					if(!node.TryGetValue(name, out subnode))
					{
						node = null;
						break;
					}
					node = subnode;
				}
				if(node != null)
					return node;
			}

			return null; // global symbol was not found
		}

		private T Parse<T>(string formula, IReductionVisitor<T> reductionVisitor)
			where T : class
		{
			if (formula == null) throw new ArgumentNullException("formula");
			if (reductionVisitor == null) throw new ArgumentNullException("reductionVisitor");

			// Cleared so that an error from an earlier call does not carry over.
			Error = null;

			lock (s_parser_lock)
			{
				if (!s_parser.Open(new StringReader(formula)))		
				{
					Error = new ParseError(ErrorType.Internal);
					return null;
				}

				bool done = false;
				// ParseOne returns null for every engine step except acceptance, so the loop runs
				// until an error is set or the accepted result is handed to Finish.
				while (!done)
				{
					T result = ParseOne(reductionVisitor);
					if (Error != null)
					{
						done = true;
						result = null;
					}
					else if(result != null)
					{
                        return ParseEnd(reductionVisitor, result);
					}
				}

				return null;
			}
		}

		private T ParseOne<T>(IReductionVisitor<T> reductionVisitor) where T : class
		{
			var response = s_parser.Parse();

			switch (response)
			{
				case ParseMessage.TokenRead:		// Gold reads new token
					break;
				case ParseMessage.Reduction:		// Custom action
					try
					{
                        var reduction = (Reduction)s_parser.CurrentReduction;
                        // The result is stored on the reduction so that enclosing reductions can
                        // use it; on Accept, the root reduction's tag becomes the result.
                        reduction.Tag = reductionVisitor.ProcessReduction(reduction);
					}
					catch (Exception exc)
					{
						// An exception from the visitor is turned into a Semantic error at the
						// current position instead of being passed on.
						Error = new ParseError(ErrorType.Semantic, s_parser.CurrentPosition(), "Exception Message: " + exc.Message);
					}
					break;
				case ParseMessage.Accept:			// Gold accepted the passed string
					return (T)((Reduction)s_parser.CurrentReduction).Tag; // Result
				case ParseMessage.NotLoadedError:	// Tables not loaded
					Error = new ParseError(ErrorType.Internal);
					break;
				case ParseMessage.LexicalError:		// Lexical error (Can't recognize a symbol)
					Error = new ParseError(ErrorType.Lexical, s_parser.CurrentPosition(), "Read: "+s_parser.CurrentToken().Data);
					break;
				case ParseMessage.SyntaxError:		// Syntax error (Tokens don't form a valid sentence)
					Error = new ParseError(ErrorType.Syntax, s_parser.CurrentPosition(), "Read: "+s_parser.CurrentToken().Data+"; Expecting: "+s_parser.ExpectedSymbols().Text());
					break;
				case ParseMessage.InternalError:	// Internal error (Something's wrong in the tables)
					Error = new ParseError(ErrorType.Internal);
					break;
				case ParseMessage.GroupError:		// Unexpected end of input inside a group
					Error = new ParseError(ErrorType.Syntax, s_parser.CurrentPosition(), "Unexpected end of formula");
					break;
			}

			return null;
		}

		private T ParseEnd<T>(IReductionVisitor<T> reductionVisitor, T result) where T : class
		{
			return reductionVisitor.Finish(result);
		}

		/// <summary>
		/// Parse a formula and compile it to a function.
		/// </summary>
		public Func<double> Parse(string formula)
		{
			// On failure this returns null, and Error tells why.
			Expression tree = Parse<Expression>(formula, new ParseReductionVisitor(this));
			if(tree != null)
				return Compile(tree);
			return null;
		}

		/// <summary>
		/// Parse a formula and generate an annotated formula string.
		/// </summary>
		public IEnumerable<Annotation> Annotate(string formula)
		{
			return Parse<AnnotationNode>(formula, new AnnotateReductionVisitor(this));
		}

		private Func<double> Compile(Expression expr)
		{
			// The tree becomes a parameterless lambda, and each call compiles a new delegate.
			return Expression.Lambda<Func<double>>(expr).Compile();
		}
	}
}
