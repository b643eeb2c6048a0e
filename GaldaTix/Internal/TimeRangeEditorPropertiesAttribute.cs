using System;

namespace GaldaTix.Internal
{
    /// <summary>
    /// Свойства редактора диапазона времени.
    /// </summary>
    public class TimeRangeEditorPropertiesAttribute : Attribute
    {
        /// <summary>
        /// Title is set once here and cannot be changed after construction.
        /// </summary>
        public TimeRangeEditorPropertiesAttribute(string title)
        {
            Title = title;
        }

        /// <summary>
        /// Заголовок.
        /// </summary>
        public string Title { get; private set; }
    }
}
