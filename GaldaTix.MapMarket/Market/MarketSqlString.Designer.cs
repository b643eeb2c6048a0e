namespace GaldaTix.MapMarket.Market {
    /// <summary>
    ///   Класс ресурса со строгой типизацией для поиска локализованных строк и пр.
    /// </summary>
    // Этот класс был автоматически создан средством "StronglyTypedResourceBuilder"
    // класса с помощью such as ResGen или Visual Studio.
    // Чтобы добавить или удалить член, измените файл .ResX и снова запустите ResGen
    // с параметром /str или перестройте свой проект VS.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class MarketSqlString {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal MarketSqlString() {
        }
        
        /// <summary>
        ///   Возвращает кэшированный экземпляр ResourceManager, использованный этим классом.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("GaldaTix.MapMarket.Market.MarketSqlString", typeof(MarketSqlString).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Перезаписывает свойство CurrentUICulture текущего потока для всех
        ///   обращений к ресурсу с помощью этого класса ресурса со строгой типизацией.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на UPDATE Agents     &quot; +
        ///        &quot;SET color = @color&quot; +
        ///        &quot;WHERE id = @id.
        /// </summary>
        internal static string AgentColorUpdate {
            get {
                return ResourceManager.GetString("AgentColorUpdate", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на SELECT ID, Gsm, Mail, Agent, WorkTime, Unit, Color, Phone, Zdsol, SynhroCode     &quot; +
        ///        &quot;FROM Agents     &quot; +
        ///        &quot;WHERE (@zdsolForceReason=1) or (@zdsolForceReason IS NULL &amp; Zdsol=1)&quot;.
        /// </summary>
        internal static string AgentQuery {
            get {
                return ResourceManager.GetString("AgentQuery", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на EXEC SelectAgentByUser @userId, @zdsol.
        /// </summary>
        internal static string SelectAgentByUser {
            get {
                return ResourceManager.GetString("SelectAgentByUser", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на SELECT ID, LogisticName, LogisticType, Color, Body, Weight AS Weight1, BodyPriority
        ///FROM Transports
        ///WHERE zdsol = CASE WHEN @zdsolForceReason IS NULL THEN @zdsol WHEN @zdsolForceReason=1 THEN 1 ELSE 0 END
        ///ORDER BY LogisticName.
        /// </summary>
        internal static string TransportQuery {
            get {
                return ResourceManager.GetString("TransportQuery", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на UPDATE Transports     &quot; +
        ///        &quot;SET AT = @AT     &quot; +
        ///        &quot;WHERE ID = @ID.
        /// </summary>
        internal static string TransportUpdateAT {
            get {
                return ResourceManager.GetString("TransportUpdateAT", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Ищет локализованную строку, похожую на UPDATE Transports     &quot; +
        ///        &quot;SET color = @color&quot; +
        ///        &quot;WHERE id = @id.
        /// </summary>
        internal static string TransportUpdateColor {
            get {
                return ResourceManager.GetString("TransportUpdateColor", resourceCulture);
            }
        }
    }
}
