namespace OnvifProfileT {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public delegate void GetDPAddressesCompletedEventHandler(object sender, GetDPAddressesCompletedEventArgs e);
}
