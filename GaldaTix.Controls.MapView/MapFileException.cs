/*
 * Exception type raised for map file errors, optionally carrying a MapFileStatus. The status
 * constructor builds its message through GetStatusMessage, which throws
 * ArgumentOutOfRangeException for any status other than Ok and BadHeader. The other constructors
 * leave the status at its default value.
 */
using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;

namespace GaldaTix.Controls.MapView
{
    [Serializable]
    public class MapFileException : Exception
    {
        /// <summary>
        /// Set only by the status constructor.
        /// </summary>
        private readonly MapFileStatus status;

        /// <summary>
        /// Создание нового экземпляра класса <see cref="MapFileException"/>
        /// </summary>
        /// <param name="status">Статус, который вызвал исключение</param>
        /// <exception cref="ArgumentOutOfRangeException"><c>status</c> is invalid.</exception>
        public MapFileException(MapFileStatus status)
            : base(GetStatusMessage(status))
        {
            this.status = status;
        }

        public MapFileException()
        {
        }

        [SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "int")]
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1")]
        public MapFileException(string message)
            : base(message)
        {
        }

        [SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "int")]
        public MapFileException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        [SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "int")]
        public MapFileStatus Status
        {
            [DebuggerStepThrough]
            get { return this.status; }
        }

        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
        private static string GetStatusMessage(MapFileStatus status)
        {
            // Runs inside the base constructor call, so an unmapped status fails before this
            // exception is created.
            switch (status)
            {
                case MapFileStatus.Ok: return "OK.";
                case MapFileStatus.BadHeader: return "Неверный заголовок файла.";

                default:
                    throw new ArgumentOutOfRangeException("status");
            }
        }
    }
}
