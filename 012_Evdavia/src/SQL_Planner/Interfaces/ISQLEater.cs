namespace SQL_Planner.Interfaces
{

    /// <summary>
    /// The bottom-level interface used by all tokens
    /// that constitute SQL. ALL objects that implement
    /// this interface and which are "greedy" enough
    /// will attempt to consume their token from
    /// a block of SQL text of unknown decomposition
    /// .
    /// Tokens are predefined bits of SQL like
    /// "COUNT" or "ORDER BY" or "HAVING" or "DELETE".
    /// 
    /// To implement an SQL object patern, like
    /// a function, the actual function name like "COUNT"
    /// should be a token, as should be the opening
    /// round bracket, closing round bracket etc
    /// So a function gets implemented as a number
    /// of tokens.
    /// </summary>
    public interface ISQLEater
    {
        /// <summary>
        /// This variable will indicate
        /// that given a string passed to the
        /// TryEat function, that the string
        /// contained the token in question,
        /// and exactly what was eaten by the Eater.
        /// 
        /// This may look like redundant code, but it may
        /// not actually matter waht has aleady been
        /// eaten in the string in question, and only
        /// what is eaten after what has been
        /// eaten so far. This is to allow
        /// Eaters to both eat at the start of
        /// the string, and then consume more of it at a point
        /// in the string in the SQL text
        /// </summary>
        string AtePortion { get; set; }
        /// <summary>
        /// The same result that TryEat last returned. Each call replaces it.
        /// </summary>
        EatResult AteResult { get; set; }
        /// <summary>
        /// Matches only at the start of the text. When nothing matches, implementations return a
        /// result with AteSomething false and an empty portion rather than null, so callers test
        /// AteSomething.
        /// </summary>
        EatResult TryEat(string SQLDinner);
    }
}
