define({ root:
{
	"scientificFormat": "#E0",
	"infinity": "∞",
	"list": ";",
	"percentSign": "%"
},
	"ru": true
});
