define({ root:
{
	"field-weekday": "Day of the Week",
	"field-era": "Era",
	"field-year": "Year",
	"field-month": "Month",
	"field-day": "Day"
},
	"ru": true
});
