/*
 * Pairs a formula Parser with a Variables module built from an instrument list, so formulas can
 * call the Black-76 and Black-Scholes functions and read the variables. Because this is a struct,
 * a default instance such as Empty has null fields and reports IsEmpty. Dispose releases only the
 * variables and then marks the instance disposed.
 */
namespace BRINENOR.GK3

{

	using System;



	using BRINENOR.FormulaMaster;

	using BRINENOR.FormulaMasterUtil;

	using BRINENOR.GK3.Interface;

	using BRINENOR.CALRAREN;

	using BRINENOR.OptionsMath.Black76;

	using BRINENOR.OptionsMath.BlackScholes;



	public struct GKParser : IDisposable, IParserProvider

	{

		public static GKParser Empty { get { return new GKParser(); } }







		public Parser    Parser      { get { return this._parser; } }

		private readonly Parser    _parser;







		public Variables Variables   { get { return this._variables; } }

		private readonly Variables _variables;











		public Boolean  IsDisposed   { get { return this._isDisposed; } }

		private Boolean _isDisposed;







		public Boolean IsEmpty       { get { return (this._parser == null); } }
















		public GKParser(InstrumentList instrumentList)

		{

			if (instrumentList == null) {

				throw new ArgumentNullException("instrumentList");

			}







			this._variables = new Variables(instrumentList);







			this._parser = new Parser();

			this._parser.AddModule(new OptionsMath.Black76.Functions());

			this._parser.AddModule(new OptionsMath.BlackScholes.Functions());

			this._parser.AddModule(this._variables);



			this._isDisposed = false;

		}









		public void Dispose()

		{

			// A second call on the same instance returns here, so Variables.Dispose runs only
			// once.
			if (this._isDisposed)

				return;



			this._variables.Dispose();



			this._isDisposed = true;

		}

	}

}
