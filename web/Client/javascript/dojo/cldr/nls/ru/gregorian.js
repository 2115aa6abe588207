define({
	"field-weekday": "День недели",
	"field-era": "Эра",
	"field-year": "Год"
});
