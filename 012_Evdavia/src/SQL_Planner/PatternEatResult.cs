/*
 * Holds the outcome of applying an ISQLPatternEater to a list of ISQLEater tokens. It stores the
 * pattern eater, three token lists and a flag for whether anything was consumed. There is no logic
 * here, so callers must fill in and read every field themselves.
 */
using System.Collections.Generic;

using SQL_Planner.Interfaces;

namespace SQL_Planner
{
    public class PatternEatResult
    {

        private ISQLPatternEater _patterneater;
        public ISQLPatternEater PatternEater
        {
            set
            {
                _patterneater = value;
            }
            get
            {
                return _patterneater;
            }
        }

        /// <summary>
        /// All three lists start as null and none is created here, so a reader must set them or
        /// check them for null.
        /// </summary>
        private List<ISQLEater> _origBeforEat;
        public List<ISQLEater> OriginalBeforEat
        {
            set
            {
                _origBeforEat = value;
            }
            get
            {
                return _origBeforEat;
            }
        }

        private List<ISQLEater> _remaining;
        public List<ISQLEater> Remaining
        {
            set
            {
                _remaining = value;
            }
            get
            {
                return _remaining;
            }
        }

        private List<ISQLEater> _atePortion;
        public List<ISQLEater> AtePortion
        {
            set
            {
                _atePortion = value;
            }
            get
            {
                return _atePortion;
            }
        }

        /// <summary>
        /// This flag stays false until a caller sets it.
        /// </summary>
        private bool _ateSomething;
        public bool AteSomething
        {
            set
            {
                _ateSomething = value;
            }
            get
            {
                return _ateSomething;
            }
        }
    }
}
