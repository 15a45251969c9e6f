namespace BRINENOR.GK3.Controls.Filtering
{
    /// <summary>
    /// Provides a formula module to the shared mechanism for determining whether a market matches a formula.
    /// </summary>
    /// <seealso cref="BRINENOR.GK3.Interface.IParserProvider" />
    /// <seealso cref="BRINENOR.GK3.Controls.Filtering.FormulaFilterControl"/>
    internal class FilterParserProvider : BRINENOR.GK3.Interface.IParserProvider
    {
        /// <summary>
        /// Each provider owns its own parser, holding only the given variables module.
        /// </summary>
        public FilterParserProvider(BRINENOR.FormulaMasterUtil.IModule variables)
        {
            this.Parser = new BRINENOR.FormulaMaster.Parser();
            this.Parser.AddModule(variables);
        }

        public BRINENOR.FormulaMaster.Parser Parser
        { get; private set; }
    }
}
