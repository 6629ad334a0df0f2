namespace QAChartWeb {
    
    
    public partial class DefineUser {
    }
}
