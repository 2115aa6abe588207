function BrowserInfo() {
	this.userAgent = navigator.userAgent;
}
