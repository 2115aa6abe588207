define({
	"list": ";",
	"infinity": "∞"
});
